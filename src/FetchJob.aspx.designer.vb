Option Strict On
Option Explicit On


Partial Public Class FetchJob
End Class
