' Stand-in for the iControls web controls: iDropDownList (filled from SQL), ConfirmationButton, SingleClickButton
' and SkinResource, as plain WebForms controls.
Imports System.Data.SqlClient

Namespace iControls
    ' A DropDownList filled by Populate from SQLString on ConnectionString: column 0 text, column 1 value.
    Public Class iDropDownList
        Inherits DropDownList
        Public Property ConnectionString As String
        Public Property SQLString As String

        Public Sub Populate(ByVal AddBlank As Boolean, ByVal BlankText As String, ByVal BlankValue As String)
            If Len(SQLString) > 0 Then
                Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(SQLString, cn)
                    cn.Open()
                    Using r As SqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Items.Add(New ListItem(r(0) & "", r(1) & ""))
                        End While
                    End Using
                End Using
            End If
            If AddBlank Then Items.Insert(0, New ListItem(BlankText, BlankValue))
        End Sub
    End Class

    ' A Button that asks confirm(ConfirmText) on the client before posting back.
    Public Class ConfirmationButton
        Inherits Button
        Public Property ConfirmText As String = "Are you sure?"
        Public Overrides Property OnClientClick As String
            Get
                Return "if(!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmText) & "'))return false;" & MyBase.OnClientClick
            End Get
            Set(ByVal value As String)
                MyBase.OnClientClick = value
            End Set
        End Property
    End Class

    ' A Button that disables itself on the client when clicked, then posts back through __doPostBack.
    Public Class SingleClickButton
        Inherits Button
        Public Sub New()
            UseSubmitBehavior = False
        End Sub
        Public Overrides Property OnClientClick As String
            Get
                Return "this.disabled=true;" & MyBase.OnClientClick
            End Get
            Set(ByVal value As String)
                MyBase.OnClientClick = value
            End Set
        End Property
    End Class

    ' The skin's stylesheet holder; this stand-in has no skins, so it renders nothing.
    Public Class SkinResource
        Inherits Control
    End Class
End Namespace
