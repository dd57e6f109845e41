' Stand-in for iControls.ComboBox: a drop-down list control with Items (modData.getComboIndex).
Namespace iControls
  Public Class ComboBox
    Inherits DropDownList
  End Class
End Namespace
