' Stand-in for Telerik.Web.UI (RadControls for ASP.NET AJAX): RadUpload with the files posted through it, and
' RadScriptManager, RadStyleSheetManager, RadProgressManager and RadProgressArea as plain controls.
Namespace Telerik.Web.UI
    ' A file posted through a RadUpload.
    Public Class UploadedFile
        Private ReadOnly _File As HttpPostedFile

        Friend Sub New(ByVal File As HttpPostedFile)
            _File = File
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return _File.FileName
            End Get
        End Property

        Public Sub SaveAs(ByVal FileName As String, ByVal Overwrite As Boolean)
            If Not Overwrite AndAlso IO.File.Exists(FileName) Then Throw New IO.IOException("The file " & FileName & " already exists.")
            _File.SaveAs(FileName)
        End Sub
    End Class

    ' Renders InitialFileInputsCount file inputs (named <UniqueID>file<n>) and makes its form post multipart;
    ' UploadedFiles holds the files chosen in them.
    Public Class RadUpload
        Inherits WebControl
        Public Property InitialFileInputsCount As Integer = 1

        Public ReadOnly Property UploadedFiles As List(Of UploadedFile)
            Get
                Dim Files As HttpFileCollection = Page.Request.Files
                Return Enumerable.Range(0, Files.Count).Where(Function(i) Files.GetKey(i).StartsWith(UniqueID & "file") AndAlso Len(Files(i).FileName) > 0) _
                    .Select(Function(i) New UploadedFile(Files(i))).ToList()
            End Get
        End Property

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For i As Integer = 0 To InitialFileInputsCount - 1
                writer.Write("<input type=""file"" name=""" & UniqueID & "file" & i & """ /><br />")
            Next
        End Sub
    End Class

    ' The script and stylesheet managers load Telerik's client files; the plain controls here need none.
    Public Class RadScriptManager
        Inherits Control
    End Class

    Public Class RadStyleSheetManager
        Inherits Control
    End Class

    ' Upload progress is polled by Telerik's client script; the stand-in shows none.
    Public Class RadProgressManager
        Inherits Control
    End Class

    Public Class RadProgressArea
        Inherits WebControl
    End Class
End Namespace
