' Stand-in for the tax office's bill API, which cannot be had here. Listens on the URL of its first
' argument, else of its setting Url (loopback), and takes POST /api/bill and /api/billreturn with a
' JSON body. It answers with the API's status text: 100 for a user name or password other than its
' settings UserName and Password, 104 for a required field missing or empty, 101 for a bill or
' credit note that the seller already has, else it keeps it and answers 200.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Module BillApi
    Private ReadOnly mdicRequired As New Dictionary(Of String, String()) From {
        {"/api/bill", {"seller_pan", "fiscal_year", "invoice_number"}},
        {"/api/billreturn", {"ref_invoice_number", "credit_note_number"}}}
    Private ReadOnly mhsKept As New HashSet(Of String)

    Sub Main(ByVal args() As String)
        Dim strUrl As String = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("Url"))
        Dim objListener As New HttpListener
        objListener.Prefixes.Add(strUrl)
        objListener.Start()
        Console.WriteLine("Bill API stand-in on " & strUrl)
        Do
            Dim ctx As HttpListenerContext = objListener.GetContext()
            Dim strPath As String = ctx.Request.Url.AbsolutePath
            If ctx.Request.HttpMethod <> "POST" OrElse Not mdicRequired.ContainsKey(strPath) Then
                ctx.Response.StatusCode = 404
                ctx.Response.Close()
                Continue Do
            End If
            Dim dicBody As Dictionary(Of String, Object)
            Using sr As New StreamReader(ctx.Request.InputStream)
                dicBody = TryCast(New JavaScriptSerializer().DeserializeObject(sr.ReadToEnd()), Dictionary(Of String, Object))
            End Using
            If dicBody Is Nothing Then dicBody = New Dictionary(Of String, Object)
            Dim strNumber As String = Field(dicBody, If(strPath = "/api/bill", "invoice_number", "credit_note_number"))
            Dim strAnswer As String = Answer(strPath, dicBody)
            Console.WriteLine(strPath & " " & strNumber & " " & strAnswer)
            Dim bytAnswer As Byte() = Text.Encoding.UTF8.GetBytes(strAnswer)
            ctx.Response.OutputStream.Write(bytAnswer, 0, bytAnswer.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Field(ByVal dicBody As Dictionary(Of String, Object), ByVal strName As String) As String
        Dim objValue As Object = Nothing
        dicBody.TryGetValue(strName, objValue)
        Return Convert.ToString(objValue)
    End Function

    Private Function Answer(ByVal strPath As String, ByVal dicBody As Dictionary(Of String, Object)) As String
        If Field(dicBody, "username") <> ConfigurationManager.AppSettings("UserName") OrElse
           Field(dicBody, "password") <> ConfigurationManager.AppSettings("Password") Then
            Return "100"
        End If
        If mdicRequired(strPath).Any(Function(strName) Field(dicBody, strName) = "") Then
            Return "104"
        End If
        ' A bill is the seller's by fiscal year and invoice number; a credit note by its number.
        Dim strKey As String = String.Join("|", strPath, Field(dicBody, "seller_pan"),
            If(strPath = "/api/bill", Field(dicBody, "fiscal_year") & "|" & Field(dicBody, "invoice_number"), Field(dicBody, "credit_note_number")))
        Return If(mhsKept.Add(strKey), "200", "101")
    End Function
End Module
