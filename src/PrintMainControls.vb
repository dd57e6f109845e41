' PrintMain's helper: a web control's current value, as PG_GetCrystalParamsValue turns it into a report parameter.
Partial Module PrintMain
  Private Function _GetControlData(ByVal Ctl As WebControl) As String
    If TypeOf Ctl Is CheckBox Then Return CStr(CType(Ctl, CheckBox).Checked)
    If TypeOf Ctl Is ITextControl Then Return CType(Ctl, ITextControl).Text ' TextBox, Label; a list's selected value
    Return ""
  End Function
End Module
