' Imported by SlickGridDataExport.ashx.vb; none of its members is used.
Module modGrid
End Module
