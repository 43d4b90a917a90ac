Imports System.Web
Imports System.Web.Services
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Serialization

Public Class miaAutoprov : Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Reads the whole request body, URL-decodes it and parses it as JSON into HandlerRequest. It
    ''' then replaces the License and Licensing parts with fixed values, builds the provisioning XML
    ''' and writes that XML back. Only SipAccount is taken from the caller.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim sr As New StreamReader(context.Request.InputStream)
        Dim jsondata As String
        jsondata = sr.ReadToEnd()
        ' The body is URL-decoded before JSON parsing, so percent escapes in the body are resolved
        ' first. Any literal plus sign in the JSON becomes a space.
        jsondata = HttpUtility.UrlDecode(jsondata, System.Text.Encoding.UTF8)

        Dim JSONSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
        ' JavaScriptSerializer matches JSON keys to HandlerRequest property names, and keys with
        ' no match are left at Nothing. BuildXML reads SipAccount through reflection, so a request
        ' without a SipAccount object makes that read fail.
        Dim myRequestData As miaAutoprov.HandlerRequest = JSONSerializer.Deserialize(Of miaAutoprov.HandlerRequest)(jsondata)


        ' Whatever License and Licensing the client sent is overwritten below. Everything past
        ' this point depends only on the request's SipAccount.
        With myRequestData
            ' Every license field is a string, including the numeric and flag-like ones, because
            ' c_License declares them all As String. BuildXML copies each one, empty strings
            ' included, into a parameter.
            Dim myLicense As New miaAutoprov.HandlerRequest.c_License
            myLicense.SchemeGUID = "YOUR_SCHEME_GUID"
            myLicense.GUIDOfThisInstallation = "2b15a3b8-1111-2222-4444-a5e07987"
            myLicense.MachineID = "00000000-0000-0000-0000-000000000000"
            myLicense.PreviousMachineID = "00000000-0000-0000-0000-000000000000"
            myLicense.LanguageID = "1033"
            myLicense.UserNameOnDevice = "000003e8"


            myLicense.SymmetricEncryptionCapabilities = "4103"
            myLicense.AsymmetricEncryptionCapabilities = "65600"
            myLicense.LastSuccessfulLicCheck = "604768213"
            myLicense.LastTryToCheckLic = "604768212"
            myLicense.NumOfDaysSinceLastSuccessfulLicCheck = "0"
            myLicense.PartnerID = "12193"
            myLicense.BrandID = "12"
            myLicense.LicensedFunctionality = "8589871626"
            myLicense.CustomerNumber = ""
            myLicense.LicenseKey = ""
            myLicense.IsCurrentlyInTrialMode = "1"
            myLicense.IsLicenseKeyActive = "0"

            myLicense.CachedValueAvailableNumOfLicenses = ""
            myLicense.CachedValueTotalNumOfLicensesAllowed = ""
            myLicense.HasThisInstallationBeenActivated = ""
            myLicense.TrialExpiryDays = "0.00000"

            ' Assigning through the With block replaces the deserialized License outright; no
            ' fields are merged.
            .License = myLicense

            ' The order of Add calls is the order in which BuildXML emits the WebLicURL
            ' parameters.
            Dim myWebLicURLs As New List(Of miaAutoprov.HandlerRequest.c_Licensing.URL)
            With myWebLicURLs
                .Add(New miaAutoprov.HandlerRequest.c_Licensing.URL With {
                                  .URL = "http://val.host-a.example/NinjaAutoprovWebService/svc.aspx",
                                  .SetValue = True})
                .Add(New miaAutoprov.HandlerRequest.c_Licensing.URL With {
                                  .URL = "http://val.host-b.example/NinjaAutoprovWebService/svc.aspx",
                                  .SetValue = True})
                .Add(New miaAutoprov.HandlerRequest.c_Licensing.URL With {
                                  .URL = "http://val.host-c.example/NinjaAutoprovWebService/svc.aspx",
                                  .SetValue = True})
            End With

            ' The first URL's query string keeps characters such as & and < as literal text.
            ' Escaping them is left to the XML serialization in BuildXML.
            Dim myLicURLs As New List(Of miaAutoprov.HandlerRequest.c_Licensing.URL)
            With myLicURLs
                .Add(New miaAutoprov.HandlerRequest.c_Licensing.URL With {
                                  .URL = "https://www.host-b.example/NinjaAutoprov/license.aspx?test=1&test=2&datenbankvalue=<dbssss[tblname[xy]]",
                                  .SetValue = True})
                .Add(New miaAutoprov.HandlerRequest.c_Licensing.URL With {
                                  .URL = "https://fallback.host-b.example/NinjaAutoprov/license.aspx",
                                  .SetValue = True})
            End With

            ' The object initializer replaces the lists that c_Licensing creates by default, so
            ' WebLicURLs and LicURLs hold exactly the URLs added above.
            .Licensing = New miaAutoprov.HandlerRequest.c_Licensing With {
                .WebLicURLs = myWebLicURLs,
                .LicURLs = myLicURLs}
        End With

        Dim iAutoprovXML As XmlDocument = BuildXML(myRequestData)


        ' Generate response
        context.Response.Clear()
        ' Content type and UTF-8 encoding are set before the document is written to
        ' Response.Output, so the text writer emits UTF-8.
        context.Response.ContentType = "text/xml"
        context.Response.ContentEncoding = System.Text.Encoding.UTF8
        ' NoCache plus Expires = -1 tell clients and proxies not to reuse a stored copy. The
        ' browser may still keep it in history.
        context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        context.Response.Expires = -1
        context.Response.Cache.SetAllowResponseInBrowserHistory(True)

        ' XmlDocument.Save writes the whole document, including its XML declaration, to the
        ' response's text writer.
        iAutoprovXML.Save(context.Response.Output)
        ' Response.End flushes the output and stops the request at once, so nothing after this
        ' call runs.
        context.Response.End()

    End Sub

    ''' <summary>
    ''' Builds a root provisioning document with two parts: the SIP account in plain form, and every
    ''' other section serialized, then passed through the Encryption helper and stored as one
    ''' string. All autoconfig and polling values are fixed here. Only the SIP account and license
    ''' values come from the argument.
    ''' </summary>
    Private Function BuildXML(ByVal incomingData As miaAutoprov.HandlerRequest) As XmlDocument

        Dim SipAccounts As New List(Of ProvisioningXMLBuilder.RootProvisioning.c_Provisioning.c_SipAccount)
        Dim encProvisioningDatas As ProvisioningXMLBuilder.EncryptedProvisioningData
        Dim encProvDataAsUnencryptedString As String
        Dim encProvDataAsEncryptedString As String
        Dim encProvDataAutoCOnfig As ProvisioningXMLBuilder.EncryptedProvisioningData.c_Autoconfig
        Dim encProvDataLicense As ProvisioningXMLBuilder.EncryptedProvisioningData.c_License
        Dim encProvDataLicensing As ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing
        Dim encProvDataPolling As ProvisioningXMLBuilder.EncryptedProvisioningData.c_Polling

        Dim mySipAccParams As New List(Of ProvisioningXMLBuilder.Param)
        'Add SIP-Account
        With mySipAccParams
            ' Each public property of c_SipAccount becomes a Param whose Name is the property name
            ' and whose Value is read from the request. Renaming a property therefore renames the
            ' emitted parameter.
            For Each prop As Reflection.PropertyInfo In GetType(miaAutoprov.HandlerRequest.c_SipAccount).GetProperties.ToList
                If prop.Name = "UniqueIDOfAccount" Then Continue For
                .Add(New ProvisioningXMLBuilder.Param With {
                     .Name = prop.Name,
                     .Value = prop.GetValue(incomingData.SipAccount)})
            Next
        End With


        ' Exactly one account entry is produced per request, with a fixed table name and prefix.
        SipAccounts.Add(New ProvisioningXMLBuilder.RootProvisioning.c_Provisioning.c_SipAccount With {
                        .Table = "tblSettingsSIPAccountsValues",
                        .prefix = "attr_SIPAcc",
                        .UniqueIDOfAccount = incomingData.SipAccount.UniqueIDOfAccount,
                        .Params = mySipAccParams})

        'Add License Information 
        Dim myLicParams As New List(Of ProvisioningXMLBuilder.Param)
        With myLicParams
            ' Unlike the SIP loop, no property is skipped. All c_License properties, with the
            ' fixed values set in ProcessRequest, become license parameters.
            For Each prop As Reflection.PropertyInfo In GetType(miaAutoprov.HandlerRequest.c_License).GetProperties.ToList
                .Add(New ProvisioningXMLBuilder.Param With {
                     .Name = prop.Name,
                     .Value = prop.GetValue(incomingData.License)})
            Next
        End With
        ' Sections built here are collected into EncryptedProvisioningData, so they reach the
        ' client only inside the encrypted string.
        encProvDataLicense = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_License With {
        .Params = myLicParams}

        'Add licensing-URL's 
        Dim myWebLicParams As New List(Of ProvisioningXMLBuilder.Param)
        With myWebLicParams
            ' IIf evaluates both branches and returns an Object. A URL with SetValue True yields
            ' SetValue 1, and False yields 0. Every URL in the list becomes its own WebLicURL
            ' parameter, in list order.
            For Each iWebLicURL As miaAutoprov.HandlerRequest.c_Licensing.URL In incomingData.Licensing.WebLicURLs
                .Add(New ProvisioningXMLBuilder.Param With {
                     .Name = "WebLicURL",
                     .SetValue = IIf(iWebLicURL.SetValue, 1, 0),
                     .Value = iWebLicURL.URL})
            Next
        End With
        Dim myLicURLParams As New List(Of ProvisioningXMLBuilder.Param)
        With myLicURLParams
            ' Same mapping as above, with each entry named LicURL. Two URLs here give two LicURL
            ' parameters with the same name and different values.
            For Each iLicURL As miaAutoprov.HandlerRequest.c_Licensing.URL In incomingData.Licensing.LicURLs
                .Add(New ProvisioningXMLBuilder.Param With {
                     .Name = "LicURL",
                     .SetValue = IIf(iLicURL.SetValue, 1, 0),
                     .Value = iLicURL.URL})
            Next
        End With

        ' Web and plain licensing URLs stay in separate child sections, so a reader can tell them
        ' apart even though both use the Param shape.
        encProvDataLicensing = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing With {
            .WebLicURLs = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing.c_WebLicURLs With {.Params = myWebLicParams},
            .LicURLs = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Licensing.c_LicURLs With {.Params = myLicURLParams}}


        ' Autoconfig settings are constant and do not depend on the request. SetValue is given as
        ' the string "1" here, while the URL parameters above receive an integer from IIf.
        Dim myAutoconfigParams As New List(Of ProvisioningXMLBuilder.Param)
        With myAutoconfigParams
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigEnabled",
                 .Value = "1"}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigResyncTimerSeconds",
                 .Value = "600"}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigResyncCommandAllowed",
                 .Value = "1"}) 'Default
            ' AutoConfigURL is added twice, once per host. Both entries are kept as separate
            ' parameters with the same name, in this order.
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigURL",
                 .Value = "https://val.host-b.example/NinjaAutoprov/xwcg.aspx"})
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigURL",
                 .Value = "https://val.host-d.example/NinjaAutoprov/xwcg.aspx"})
        End With
        encProvDataAutoCOnfig = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Autoconfig With {
        .Params = myAutoconfigParams}

        ' Polling settings are also constant. Empty Value strings, as for PollLastActionID and
        ' PollLastMessageID, are still emitted as parameters rather than left out.
        Dim myPollParams As New List(Of ProvisioningXMLBuilder.Param)
        With myPollParams
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "PollKeepAliveActivated",
                 .Value = "1"}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "PollKeepAliveTimerSeconds",
                 .Value = "300"}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "PollIgnoreOfflineResponse",
                 .Value = "1"}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "PollLastActionID",
                 .Value = ""}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "PollLastMessageID",
                 .Value = ""}) 'Default
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "PollMaxErrorCount",
                 .Value = "99999"}) 'Default
            ' Three AutoConfigPollURL entries share one name and keep the order they are added in.
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigPollURL",
                 .Value = "https://val.host-b.example/NinjaAutoprov/poll.aspx"})
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigPollURL",
                 .Value = "https://val.host-a.example/NinjaAutoprov/poll.aspx"})
            .Add(New ProvisioningXMLBuilder.Param With {
                 .SetValue = "1",
                 .Name = "AutoConfigPollURL",
                 .Value = "https://val.host-c.example/NinjaAutoprov/poll.aspx"})
        End With
        encProvDataPolling = New ProvisioningXMLBuilder.EncryptedProvisioningData.c_Polling With {
        .Params = myPollParams}


        ' The four sections are gathered into one object, so one serialization and one encryption
        ' cover all of them.
        encProvisioningDatas = New ProvisioningXMLBuilder.EncryptedProvisioningData With {
            .License = encProvDataLicense,
            .Licensing = encProvDataLicensing,
            .Autoconfig = encProvDataAutoCOnfig,
            .Polling = encProvDataPolling
            }

        ' The object is converted to an XmlDocument under the root name "root" and then to bytes.
        ' The Encryption helper turns those bytes into the string stored in the outgoing document.
        Dim encProvDataAsXMLDOC As XmlDocument = HelpersObnorelPublic.Data.GenericToXML(encProvisioningDatas, "root")
        Dim encProvDataAsUnencryptedByte As Byte() = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(encProvDataAsXMLDOC)
        encProvDataAsEncryptedString = AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.Bytes2String(encProvDataAsUnencryptedByte)
        encProvDataAsUnencryptedString = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(encProvDataAsEncryptedString)


        ' The SIP account list goes into the document as readable XML, next to the single
        ' encrypted string that holds license, licensing, autoconfig and polling.
        Dim provObject As New ProvisioningXMLBuilder.RootProvisioning With {
            .Provisioning = New ProvisioningXMLBuilder.RootProvisioning.c_Provisioning With {
            .SipSccounts = SipAccounts,
            .EncryptedProvisioningData = encProvDataAsEncryptedString
            }}
        ' The same helper and root name used for the inner data serialize the outer object.
        ' ProcessRequest writes this document to the response unchanged.
        Dim provObjectAsXMLDOC As XmlDocument = HelpersObnorelPublic.Data.GenericToXML(provObject, "root")

        Return provObjectAsXMLDOC
    End Function

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET use a fresh handler instance for each request. The
            ' handler keeps no instance fields, so each instance holds no state between requests.
            Return False
        End Get
    End Property




    ''' <summary>
    ''' Shape of the JSON the client posts. Property names must match the JSON keys exactly, because
    ''' JavaScriptSerializer binds by name.
    ''' </summary>
    Public Class HandlerRequest
        Public Property SipAccount As c_SipAccount
        Public Property License As c_License
        Public Property Licensing As c_Licensing
        ''' <summary>
        ''' Every property here except UniqueIDOfAccount is copied by reflection into the SIP
        ''' parameters. Adding a property adds an emitted parameter with no other change needed.
        ''' </summary>
        Public Class c_SipAccount
            Public Property UniqueIDOfAccount As String
            Public Property Registrar As String
            Public Property Realm As String
            Public Property UserName As String
            Public Property Password As String
            Public Property AuthUSer As String
            Public Property INTEGERUsername As String
            Public Property INTEGERPassword As String
            Public Property INTEGERArchivURL As String
            Public Property DisableVideo As String
            Public Property SocketType As String
            Public Property SIPPort As String
            Public Property RegisterExpires As String
            Public Property DNSServer As String
            Public Property Anonymous As String
            Public Property DTMFInbandOutband As String
            Public Property UseExternalIP As String
        End Class
        ''' <summary>
        ''' All of these fields are overwritten with fixed values in ProcessRequest before BuildXML
        ''' reads them. Each one also becomes a license parameter named after the property.
        ''' </summary>
        Public Class c_License
            Public Property SchemeGUID As String
            Public Property GUIDOfThisInstallation As String
            Public Property MachineID As String
            Public Property PreviousMachineID As String
            Public Property LanguageID As String
            Public Property UserNameOnDevice As String
            Public Property SymmetricEncryptionCapabilities As String
            Public Property AsymmetricEncryptionCapabilities As String
            Public Property LastSuccessfulLicCheck As String
            Public Property LastTryToCheckLic As String
            Public Property NumOfDaysSinceLastSuccessfulLicCheck As String
            Public Property PartnerID As String
            Public Property BrandID As String
            Public Property LicensedFunctionality As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property IsCurrentlyInTrialMode As String
            Public Property IsLicenseKeyActive As String
            Public Property HasThisInstallationBeenActivated As String
            Public Property CachedValueTotalNumOfLicensesAllowed As String
            Public Property CachedValueAvailableNumOfLicenses As String
            Public Property TrialExpiryDays As String
        End Class
        Public Class c_Licensing
            ''' <summary>
            ''' The inline New gives each list a non-null default, so a c_Licensing created without
            ''' initializers can still be enumerated in BuildXML.
            ''' </summary>
            Public Property WebLicURLs As New List(Of URL)
            Public Property LicURLs As New List(Of URL)
            ''' <summary>
            ''' SetValue is a Boolean here. BuildXML converts it to 1 or 0 when it builds the
            ''' licensing parameters.
            ''' </summary>
            Public Class URL
                Public Property URL As String
                Public Property SetValue As Boolean
            End Class
        End Class



    End Class

End Class
