Namespace ProvisioningXMLBuilder

    ''' <summary>
    ''' A name/value pair used by every Params list in both trees below. SetValue is a separate
    ''' string, and the test picks URL entries by SetValue='1', so it is not a copy of Value.
    ''' </summary>
    Public Class Param
        Public Property Name As String
        Public Property Value As String
        Public Property SetValue As String
    End Class

    ''' <summary>
    ''' The outer document's shape. XmlSerializer names elements after these properties, and names
    ''' list items after their class, so each account appears as a c_SipAccount element. Renaming a
    ''' property or nested class changes the XML that callers read.
    ''' </summary>
    Public Class RootProvisioning
        Public Property Provisioning As c_Provisioning
        Public Class c_Provisioning
            ''' <summary>
            ''' The misspelt name is the element name, and the test queries
            ''' /root/Provisioning/SipSccounts by it.
            ''' </summary>
            Public Property SipSccounts As List(Of c_SipAccount)
            ''' <summary>
            ''' Holds Base64 cipher text, not the nested object. The test decrypts it and parses the
            ''' result as the EncryptedProvisioningData tree.
            ''' </summary>
            Public Property EncryptedProvisioningData As String
            Public Class c_SipAccount
                Public Property Table As String
                Public Property prefix As String
                Public Property UniqueIDOfAccount As String
                Public Property Params As List(Of Param)
            End Class
        End Class
    End Class

    ''' <summary>
    ''' The second tree, whose XML is encrypted into the string above. Its root must serialize as
    ''' "root" for the test's /root/License paths.
    ''' </summary>
    Public Class EncryptedProvisioningData
        Public Property License As c_License
        Public Property Licensing As c_Licensing
        Public Property Autoconfig As c_Autoconfig
        Public Property Polling As c_Polling
        Public Class c_License
            Public Property Params As List(Of Param)
        End Class
        Public Class c_Licensing
            Public Property WebLicURLs As c_WebLicURLs
            Public Property LicURLs As c_LicURLs
            Public Class c_WebLicURLs
                Public Property Params As List(Of Param)
            End Class
            Public Class c_LicURLs
                Public Property Params As List(Of Param)
            End Class
        End Class
        Public Class c_Autoconfig
            Public Property Params As List(Of Param)
        End Class
        Public Class c_Polling
            Public Property Params As List(Of Param)
        End Class
    End Class

End Namespace
