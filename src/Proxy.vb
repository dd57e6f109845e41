Imports System.Net
Imports System.Web
Imports System.Web.SessionState
Public Class Proxy
    Implements System.Web.IHttpHandler, IRequiresSessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim wblockSize As Integer = 1048576
        Dim PartObj As Object = Nothing
        If PreprocessWebPart(context, PartObj, True, False, False) = False Then
            Exit Sub
        End If

        ' Retrieve the resource Url from the web part. 
        Dim resourceUrl As String = WebPartParam(context, "ResourceURL")
        If Len(resourceUrl) = 0 Then
            context.Response.StatusCode = 403
            context.Response.End()
            Exit Sub
        End If

        'get current values in querystring
        Dim _wbpQS As String = NZStr(context.Items("WebPartQS"), "")
        If Len(_wbpQS) > 0 Then
            If InStr(resourceUrl, "?") > 0 Then
                resourceUrl &= "&" & Mid(_wbpQS, 2)
            Else
                resourceUrl &= _wbpQS
            End If
        End If

        ' Create the request for the requested resource. 
        Dim resourceUri As New Uri(resourceUrl)
        Dim resourceRequest As HttpWebRequest = WebRequest.Create(resourceUri)

        ' Define the new request's properties. The new request will 
        ' mimic the client's request. 
        resourceRequest.Method = context.Request.HttpMethod

        ' Copy the content type property. 
        resourceRequest.ContentType = context.Request.ContentType

        ' Copy content from the client's request input stream 
        ' to the proxy's input stream. 
        If context.Request.HttpMethod.ToUpper = "POST" Then
            Dim intLen As Integer = context.Request.InputStream.Length
            resourceRequest.ContentLength = context.Request.ContentLength

            Dim b(intLen - 1) As Byte
            ' Read directly from the input stream 
            context.Request.InputStream.Read(b, 0, intLen)

            Dim s As System.IO.Stream = resourceRequest.GetRequestStream()
            s.Write(b, 0, intLen)
            s.Flush()
            s.Close()
        End If

        ' Retrieve the response from the remote resource. 
        Dim resourceResponse As HttpWebResponse
        Try
            resourceResponse = resourceRequest.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            resourceResponse = ex.Response
        End Try

        ' Copy the remote resource's response 
        ' properties to the current response object. 
        context.Response.StatusCode = resourceResponse.StatusCode
        context.Response.StatusDescription = resourceResponse.StatusDescription
        context.Response.Charset = resourceResponse.CharacterSet
        context.Response.ContentType = resourceResponse.ContentType

        ' Implement a buffer to read the remote response, 
        ' and then copy to this app's response output stream. 
        Using resourceResponseStream As IO.Stream = resourceResponse.GetResponseStream()
            ' Read the remote resource's response stream. 
            'does not work if internet not present (and possibly firewalls etc.)
            Dim buffer() As Byte = New Byte(wblockSize - 1) {}
            Dim bytesRead As Integer = 1
            While bytesRead > 0
                ' Read a block of data from the remote stream. 
                bytesRead = resourceResponseStream.Read(buffer, 0, wblockSize)

                ' Write the data block to the current output stream. 
                If bytesRead = wblockSize Then
                    context.Response.BinaryWrite(buffer)
                ElseIf bytesRead > 0 Then
                    Dim resizedBuffer() As Byte = New Byte(bytesRead - 1) {}
                    Array.Copy(buffer, resizedBuffer, bytesRead)

                    context.Response.BinaryWrite(resizedBuffer)
                End If
            End While
        End Using
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
