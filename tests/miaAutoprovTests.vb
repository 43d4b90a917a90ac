Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports System.Xml
Imports Xunit

''' <summary>
''' Drives the handler in-process. A custom worker request feeds an HttpContext, and the XML the
''' handler writes is read back.
''' </summary>
Public Class miaAutoprovTests

    ' A POST as the host hands it to the handler: the body preloaded, its length in Content-Length.
    Private Class PostRequest : Inherits SimpleWorkerRequest
        ''' <summary>
        ''' The UTF-8 bytes of the body text, handed over whole as the preloaded entity.
        ''' </summary>
        Private ReadOnly Body As Byte()
        Public Sub New(ByVal body As String, ByVal output As TextWriter)
            ' Sets the virtual root "/", the test's base directory as physical path, page
            ' miaAutoprov.ashx and an empty query, and sends response bytes to the given writer.
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "miaAutoprov.ashx", "", output)
            Me.Body = System.Text.Encoding.UTF8.GetBytes(body)
        End Sub
        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            ' Reports the byte count of the UTF-8 body, which can differ from its character count.
            If index = HeaderContentLength Then Return Body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class

    ''' <summary>
    ''' Returns the Value text of the first Param anywhere in the document whose Name matches. With
    ''' no match, SelectSingleNode gives Nothing and InnerText throws, failing the test.
    ''' </summary>
    Private Shared Function ParamValue(ByVal doc As XmlDocument, ByVal name As String) As String
        Return doc.SelectSingleNode("//Param[Name='" & name & "']/Value").InnerText
    End Function

    <Fact>
    Public Sub PostedSipAccountComesBackAsProvisioningXml()
        ' The password's ampersand and space check that escaping survives URL-encoding, JSON and
        ' XML.
        Dim json = "{""SipAccount"":{""UniqueIDOfAccount"":""acc-7"",""Registrar"":""sip.example.org"",""UserName"":""alice"",""Password"":""p&ss w""}}"
        Dim output As New StringWriter()
        Dim context As New HttpContext(New PostRequest(HttpUtility.UrlEncode(json), output))
        Try
            Call New miaAutoprov().ProcessRequest(context)
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        End Try
        context.Response.Flush() ' as the host does once the handler has run

        Assert.Equal("text/xml", context.Response.ContentType)
        Dim response As New XmlDocument()
        ' The writer holds what the flush wrote, so it must be read after Flush.
        response.LoadXml(output.ToString())
        Dim account = response.SelectSingleNode("/root/Provisioning/SipSccounts/c_SipAccount")
        Assert.Equal("acc-7", account("UniqueIDOfAccount").InnerText)
        Assert.Equal("sip.example.org", ParamValue(response, "Registrar"))
        Assert.Equal("alice", ParamValue(response, "UserName"))
        Assert.Equal("p&ss w", ParamValue(response, "Password"))
        ' UniqueIDOfAccount must be a child element of the account, not also a Param.
        Assert.Null(account.SelectSingleNode("Params/Param[Name='UniqueIDOfAccount']"))

        Dim encrypted = response.SelectSingleNode("/root/Provisioning/EncryptedProvisioningData").InnerText
        Dim data As New XmlDocument()
        ' String2String reads the first 16 decoded bytes as the IV and decrypts the rest to UTF-8
        ' XML.
        data.LoadXml(AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(encrypted))
        Assert.Equal(22, data.SelectNodes("/root/License/Params/Param").Count)
        Assert.Equal("2b15a3b8-1111-2222-4444-a5e07987", ParamValue(data, "GUIDOfThisInstallation"))
        ' Only entries whose SetValue is 1 are counted.
        Assert.Equal(3, data.SelectNodes("/root/Licensing/WebLicURLs/Params/Param[Name='WebLicURL' and SetValue='1']").Count)
        Assert.Equal(2, data.SelectNodes("/root/Licensing/LicURLs/Params/Param[Name='LicURL' and SetValue='1']").Count)
        Assert.Equal("600", ParamValue(data, "AutoConfigResyncTimerSeconds"))
        Assert.Equal("300", ParamValue(data, "PollKeepAliveTimerSeconds"))
    End Sub

End Class
