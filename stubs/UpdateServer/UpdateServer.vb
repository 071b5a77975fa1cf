' Stand-in for the vendor's update web service (the CheckUpdates.asmx that the setting
' uMarkV3_Landaren_CheckUpdates names), which cannot be reached. It answers the SOAP call
' GetLatestVersion that uMark4.Landaren.CheckUpdates sends, on 127.0.0.1 only, from a table file
' of "product=version" lines; a product the table lacks gets the empty version.
' Usage: UpdateServer.exe PORT TABLE
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Xml

Public Module Program
    Public Sub Main(ByVal args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: UpdateServer.exe PORT TABLE")
            Environment.Exit(2)
        End If
        Dim Service As New Server(CInt(args(0)), args(1))
        Service.Start()
        Console.WriteLine("Answering GetLatestVersion on http://127.0.0.1:" & args(0) & "/ (Ctrl+C stops)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Class Server
    Private Const ServiceNamespace As String = "http://tempuri.org/"
    Private Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Versions As New Dictionary(Of String, String)

    ''' <summary>
    ''' Reads the table (the product name is everything before the first "=") and prepares to
    ''' listen on 127.0.0.1 at the port.
    ''' </summary>
    Public Sub New(ByVal port As Integer, ByVal tableFile As String)
        For Each Line As String In File.ReadAllLines(tableFile)
            Dim At As Integer = Line.IndexOf("="c)
            If At > 0 Then Versions(Line.Substring(0, At).Trim()) = Line.Substring(At + 1).Trim()
        Next
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim Worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                ' Stop closed the listener.
                Exit Do
            End Try
            Answer(Context)
        Loop
    End Sub

    ''' <summary>
    ''' Answers a GetLatestVersion request with its result, and anything else with a SOAP fault.
    ''' </summary>
    Private Sub Answer(ByVal Context As HttpListenerContext)
        Dim Status As Integer = 200, Body As String
        Try
            Dim Request As New XmlDocument
            Request.Load(Context.Request.InputStream)
            Dim Names As New XmlNamespaceManager(Request.NameTable)
            Names.AddNamespace("soap", SoapNamespace)
            Names.AddNamespace("u", ServiceNamespace)
            Dim Product As XmlNode = Request.SelectSingleNode("/soap:Envelope/soap:Body/u:GetLatestVersion/u:productName", Names)
            If Context.Request.Headers("SOAPAction") <> """" & ServiceNamespace & "GetLatestVersion""" OrElse Product Is Nothing Then
                Throw New InvalidOperationException("Not a GetLatestVersion call.")
            End If

            Dim Version As String = Nothing
            If Not Versions.TryGetValue(Product.InnerText, Version) Then Version = ""
            Body = "<GetLatestVersionResponse xmlns=""" & ServiceNamespace & """><GetLatestVersionResult>" &
                SecurityElement.Escape(Version) & "</GetLatestVersionResult></GetLatestVersionResponse>"
        Catch ex As Exception
            Status = 500
            Body = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" &
                SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
        End Try

        Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<soap:Envelope xmlns:soap=""" & SoapNamespace & """><soap:Body>" & Body & "</soap:Body></soap:Envelope>")
        Context.Response.StatusCode = Status
        Context.Response.ContentType = "text/xml; charset=utf-8"
        Context.Response.ContentLength64 = Bytes.Length
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Context.Response.Close()
    End Sub
End Class
