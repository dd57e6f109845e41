Option Strict On
Option Explicit On


Partial Public Class FetchExtCrystalRpt
End Class
