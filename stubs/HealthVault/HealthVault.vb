' Stand-in for the HealthVault SDK, written from the callers in src/. Each operation posts plain
' XML to the url given to the connection, where the platform stand-in (stubs/HealthVaultServer)
' answers it.

Public Class HealthRecordItem
    Public ReadOnly TypeId As Guid
    Public ReadOnly Xml As XmlDocument

    Public Sub New(ByVal typeId As Guid, ByVal xml As XmlDocument)
        Me.TypeId = typeId
        Me.Xml = xml
    End Sub

    Protected Sub New()
    End Sub

    Friend Overridable Function ToXml() As XElement
        Return <item type=<%= TypeId %>><%= XElement.Parse(Xml.DocumentElement.OuterXml) %></item>
    End Function
End Class

Public Class MailRecipient
    Public ReadOnly Address As String
    Public ReadOnly Name As String

    Public Sub New(ByVal address As String, ByVal name As String)
        Me.Address = address
        Me.Name = name
    End Sub
End Class

Public Class DateRange
    Public ReadOnly Start As Date
    Public ReadOnly [End] As Date

    Public Sub New(ByVal start As Date, ByVal [end] As Date)
        Me.Start = start
        Me.End = [end]
    End Sub
End Class

<Flags()> Public Enum HealthRecordItemPermissions
    ''' <summary>
    ''' Only Read is defined in this stub, while the SDK's enum also has further permission flags
    ''' such as Create, Update and Delete.
    ''' </summary>
    Read = 1
End Enum

Public MustInherit Class AuthorizationSetDefinition
    Friend MustOverride Function ToXml() As XElement
End Class

Public Class TypeIdSetDefinition
    Inherits AuthorizationSetDefinition
    Public ReadOnly TypeId As Guid

    Public Sub New(ByVal typeId As Guid)
        Me.TypeId = typeId
    End Sub

    Friend Overrides Function ToXml() As XElement
        Return <type-id><%= TypeId %></type-id>
    End Function
End Class

Public Class AuthorizationRule
    Public ReadOnly Permissions As HealthRecordItemPermissions
    Public ReadOnly TargetSets As IList(Of AuthorizationSetDefinition)

    ''' <summary>
    ''' exceptionSets is ignored and never stored in this stub, unlike the SDK's rule, which keeps
    ''' those sets as exclusions from its target sets.
    ''' </summary>
    Public Sub New(ByVal permissions As HealthRecordItemPermissions, ByVal targetSets As IList(Of AuthorizationSetDefinition), ByVal exceptionSets As IList(Of AuthorizationSetDefinition))
        Me.Permissions = permissions
        Me.TargetSets = targetSets
    End Sub
End Class

Namespace Web
    Public Class OfflineWebApplicationConnection
        Public ReadOnly ApplicationId As Guid
        Public ReadOnly RequestUrl As String

        ''' <summary>
        ''' offlinePersonId is ignored in this stub, while the SDK's connection uses it to act on
        ''' that person's behalf.
        ''' </summary>
        Public Sub New(ByVal applicationId As Guid, ByVal requestUrl As String, ByVal offlinePersonId As Guid)
            Me.ApplicationId = applicationId
            Me.RequestUrl = requestUrl
        End Sub

        ' Posts one request; an unreachable url or an error status throws a WebException.
        Friend Function Post(ByVal request As XElement) As String
            request.SetAttributeValue("app", ApplicationId)
            Using client As New Net.WebClient
                client.Encoding = Text.Encoding.UTF8
                client.Headers(Net.HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                Return client.UploadString(RequestUrl, request.ToString)
            End Using
        End Function

        ''' <summary>
        ''' Authentication here is only a post whose answer is dropped, while the SDK's connection
        ''' signs the application in with its certificate.
        ''' </summary>
        Public Sub Authenticate()
            Post(<authenticate/>)
        End Sub

        Public Sub SendInsecureMessageFromApplication(ByVal recipients As IEnumerable(Of MailRecipient), ByVal senderMailbox As String, ByVal senderDisplayName As String, ByVal subject As String, ByVal textBody As String, ByVal htmlBody As String)
            Post(<message from=<%= senderMailbox %> from-name=<%= senderDisplayName %> subject=<%= subject %>>
                     <%= From r In recipients Select <to address=<%= r.Address %> name=<%= r.Name %>/> %>
                     <text><%= textBody %></text>
                     <html><%= htmlBody %></html>
                 </message>)
        End Sub

        Public Function GetMeaningfulUseVDTReport(ByVal reportingPeriod As DateRange) As IEnumerable(Of MeaningfulUse.PatientActivity)
            Dim answer As XElement = XElement.Parse(Post(<vdt-report start=<%= reportingPeriod.Start %> end=<%= reportingPeriod.End %>/>))
            Return (From a In answer.Elements("activity") Select New MeaningfulUse.PatientActivity(a.@patient)).ToList
        End Function
    End Class
End Namespace

Namespace MeaningfulUse
    Public Class PatientActivity
        Public ReadOnly PatientId As String

        Public Sub New(ByVal patientId As String)
            Me.PatientId = patientId
        End Sub
    End Class
End Namespace

Namespace Package
    Public Class ConnectPackage
        ' Sends the package and returns the secret code that the platform made for it.
        Public Shared Function Create(ByVal connection As Web.OfflineWebApplicationConnection, ByVal friendlyName As String, ByVal securityQuestion As String, ByVal securityAnswer As String, ByVal externalId As String, ByVal items As IList(Of HealthRecordItem)) As String
            Return connection.Post(<package name=<%= friendlyName %> question=<%= securityQuestion %> answer=<%= securityAnswer %> external-id=<%= externalId %>>
                                       <%= From i In items Select i.ToXml() %>
                                   </package>)
        End Function
    End Class
End Namespace

Namespace ItemTypes
    Public Class CodableValue
        Public ReadOnly Text As String

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class File
        Inherits HealthRecordItem
        Public Name As String
        Public ContentType As CodableValue
        Public Content As Byte()

        Public Shared Function CreateFromFilePath(ByVal path As String, ByVal contentType As CodableValue) As File
            Return New File With {.Name = IO.Path.GetFileName(path), .ContentType = contentType, .Content = IO.File.ReadAllBytes(path)}
        End Function

        Friend Overrides Function ToXml() As XElement
            Return <file name=<%= Name %> content-type=<%= ContentType.Text %>><%= Convert.ToBase64String(Content) %></file>
        End Function
    End Class

    Public Class CCR
        Public Shared ReadOnly TypeId As New Guid("1e1ccbfc-a55d-4d91-8940-fa2fbf73c195")
    End Class
End Namespace

Namespace ApplicationProvisioning
    Public Class ApplicationBinaryConfiguration
        Public ReadOnly Data As Byte()
        Public ReadOnly ContentType As String

        Public Sub New(ByVal path As String, ByVal contentType As String)
            Me.New(IO.File.OpenRead(path), contentType)
        End Sub

        Public Sub New(ByVal stream As IO.Stream, ByVal contentType As String)
            Using stream
                Dim buffer As New IO.MemoryStream
                stream.CopyTo(buffer)
                Data = buffer.ToArray
            End Using
            Me.ContentType = contentType
        End Sub

        Friend Function ToXml(ByVal name As String) As XElement
            Return <<%= name %> content-type=<%= ContentType %>><%= Convert.ToBase64String(Data) %></>
        End Function
    End Class

    Public Class ApplicationInfo
        Public Name As String
        Public AuthorizationReason As String
        Public Description As String
        Public DomainName As String
        Public LargeLogo As ApplicationBinaryConfiguration
        Public PrivacyStatement As ApplicationBinaryConfiguration
        Public TermsOfUse As ApplicationBinaryConfiguration
        Public ReadOnly PublicKeys As New List(Of Byte())
        Public ReadOnly OfflineBaseAuthorizations As New List(Of AuthorizationRule)
    End Class

    Public Class Provisioner
        ' Registers the application and returns the id that the platform gave it.
        Public Shared Function AddApplication(ByVal connection As Web.OfflineWebApplicationConnection, ByVal info As ApplicationInfo) As Guid
            Return New Guid(connection.Post(
                <application name=<%= info.Name %> domain=<%= info.DomainName %>>
                    <reason><%= info.AuthorizationReason %></reason>
                    <description><%= info.Description %></description>
                    <%= If(info.LargeLogo Is Nothing, Nothing, info.LargeLogo.ToXml("logo")) %>
                    <%= If(info.PrivacyStatement Is Nothing, Nothing, info.PrivacyStatement.ToXml("privacy-statement")) %>
                    <%= If(info.TermsOfUse Is Nothing, Nothing, info.TermsOfUse.ToXml("terms-of-use")) %>
                    <%= From k In info.PublicKeys Select <public-key><%= Convert.ToBase64String(k) %></public-key> %>
                    <%= From r In info.OfflineBaseAuthorizations Select <rule permissions=<%= r.Permissions %>><%= From s In r.TargetSets Select s.ToXml() %></rule> %>
                </application>))
        End Function
    End Class
End Namespace
