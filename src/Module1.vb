' Runs one of three console jobs chosen by the parsed command type. "child" registers a child
' application with HealthVault and stores its id in mu_setup. "dopu" drops off a package holding
' one health record item, emails the pickup details and logs success or failure in
' patient_communication. "stat" copies the meaningful-use VDT report for a period into
' patient_vdt_activity. Each job first opens the shared connection gDBConnection1 through
' DataBaseConnect, and the last database step of each job closes it. The My namespace blocks
' provide a lazily created resource manager and a single synchronized settings instance.
Imports System
Imports System.Collections.Generic
Imports Microsoft.Health
Imports Microsoft.Health.ApplicationProvisioning
Imports Microsoft.Health.ItemTypes
Imports Microsoft.Health.MeaningfulUse
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Reflection
Imports System.Windows.Forms


Namespace My.Resources
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module Resources

    ''' <summary>
    ''' Nothing until ResourceManager is first read, then reused for every later lookup.
    ''' </summary>
    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    '<summary>
    '  Returns the cached ResourceManager instance used by this class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            ' The manager is built on first access from the base name "Resources" in this assembly
            ' and cached, so later calls skip construction.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '<summary>
    '  Overrides the current thread's CurrentUICulture property for all
    '  resource lookups using this strongly typed resource class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property
End Module
End Namespace

Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized returns a wrapper that serializes property access across threads, and
        ''' Default hands out this one shared wrapper.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.dopu.My.MySettings
            Get
                ' Forwards to MySettings.Default, so every My.Settings access returns the same
                ' object.
                Return Global.dopu.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

Module Module1

    ''' <summary>
    ''' Opened by DataBaseConnect and used by every SQL helper below. The helpers must therefore run
    ''' after a successful connect and before the step that closes the connection.
    ''' </summary>
    Private gDBConnection1 As SqlConnection

    ''' <summary>
    ''' Registry value name read under a file extension's key to find its MIME type.
    ''' </summary>
    Private Const c_valueContentType As String = "Content Type"
    ''' <summary>
    ''' Fallback MIME type used when the registry gives none.
    ''' </summary>
    Private Const c_defaultContentType As String = "application/octet-stream"
    ''' <summary>
    ''' Type id that sends LoadItemFromFile down the File item path. Any other id is loaded as XML.
    ''' </summary>
    Private ReadOnly c_typeGuidFile As New Guid("5bf4843d-653f-4fb9-bb36-3176ab9bc973")
    ''' <summary>
    ''' Placeholder tokens replaced in the email body template with the pickup URL, secret code,
    ''' signature and application id.
    ''' </summary>
    Private Const c_pickupToken As String = "[PICKUP]"
    Private Const c_secretToken As String = "[SECRET]"
    Private Const c_signature As String = "[SIGNATURE]"
    Private Const c_appId As String = "[APPID]"

    Sub Main(ByVal argsList As String())

        ' These in-memory app settings are written before any HealthVault connection is built, so
        ' later readers see the certificate subject and the .pfx path in the startup folder.
        ConfigurationSettings.AppSettings("AppCertSubject") = "WildcatApp-00000000-0000-0000-0000-000000000000"
        ConfigurationSettings.AppSettings("ApplicationCertificateFileName") = Application.StartupPath & "\privivo.pfx"

        Dim args As New DopuArguments
        args.ParseArguments(argsList)

        ' Invalid arguments print usage and stop with exit code 1 before any database or network
        ' work.
        If (Not args.ValidArguments) Then
            args.WriteUsage()
            Environment.Exit(1)
        End If

        Dim exitCode As Integer = 0


        ' The command type picks the job. An unrecognized value matches no branch and reaches the
        ' final exit with 0.
        If (args.commandType = "child") Then
            If (Not DataBaseConnect(args)) Then
                Environment.Exit(1)
            End If

            ' On failure CreateChildAppId exits with 1 itself, so returning here means the id was
            ' stored.
            CreateChildAppId(args)

        ElseIf (args.commandType = "dopu") Then
            If (Not DataBaseConnect(args)) Then
                Environment.Exit(1)
            Else
                ' A failed drop-off is still recorded, with success 'N', before exiting with 1. A
                ' successful one is recorded with 'Y'.
                If (Not Dopu(args)) Then
                    UpdateDroff(args, False)
                    Environment.Exit(1)
                End If

                UpdateDroff(args, True)

            End If
        ElseIf (args.commandType = "stat") Then
            ' For stat, EmailToAddr carries the reporting period as two dates joined by a tilde.
            ' CDate later parses each half, so the value must contain a tilde and two parseable
            ' dates.
            Dim dates As String() = args.EmailToAddr.Split("~"c)
            If (Not DataBaseConnect(args)) Then
                Environment.Exit(1)
            Else
                GetHealthVaultStatistic(args, CDate(dates(0)), CDate(dates(1)))
            End If
        End If


        ' Reached with 0 after any command that did not exit earlier.
        Environment.Exit(exitCode)
    End Sub

    ' Turns the arguments into the HealthRecordItem needed by ConnectPackage.Create
    Private Function LoadItemFromFile(ByVal typeGuid As System.Guid, ByVal filePath As String) As HealthRecordItem
        Dim item As HealthRecordItem

        ' A matching type id builds a File item from the file, with a content type looked up by
        ' extension. Any other id expects the file to hold the item's XML, and doc.Load throws on
        ' malformed content.
        If (typeGuid = c_typeGuidFile) Then
            Dim contentType As String = GetContentTypeFromPath(filePath)
            Dim ct As New CodableValue(contentType)
            item = ItemTypes.File.CreateFromFilePath(filePath, ct)

        Else
            Dim doc As New Xml.XmlDocument
            doc.Load(filePath)
            item = New HealthRecordItem(typeGuid, doc)
        End If
        Return item
    End Function

    ' Calls ConnectPackage.Create and returns the secret code
    Private Function DropOff(ByVal args As DopuArguments, ByVal conn As Web.OfflineWebApplicationConnection, ByVal item As HealthRecordItem) As String
        Dim items As New List(Of HealthRecordItem)
        items.Add(item)

        ' A new GUID is passed as the package's external id, so each run uses a fresh one. The
        ' friendly name, question and answer come straight from the arguments.
        Return Package.ConnectPackage.Create(conn, args.AppFriendlyName, args.Question, args.Answer, System.Guid.NewGuid.ToString, items)
    End Function

    ''' <summary>
    ''' Sends the pickup email on every call. The body template comes from
    ''' MU_Setup.health_vault_email, and a failed query is printed only in debug mode. The message
    ''' is then sent with an empty body.
    ''' </summary>
    Private Sub MaybeSendEmail(ByVal args As DopuArguments, ByVal conn As Web.OfflineWebApplicationConnection, ByVal secretCode As String, ByVal signature As String)
        Dim bodyStr As String = String.Empty

        Try
            Dim cmd As New SqlClient.SqlCommand
            Dim Sql As String
            Dim DataRdr As SqlClient.SqlDataReader

            ' Runs on the shared connection, which must be open with no other reader active.
            Sql = "select health_vault_email from MU_Setup"
            cmd.CommandTimeout = 90
            cmd.CommandText = Sql
            cmd.Connection = gDBConnection1
            cmd.CommandType = CommandType.Text
            DataRdr = cmd.ExecuteReader()

            ' With no MU_Setup row Read returns False, the body stays empty and the reader is closed.
            If (DataRdr.Read() AndAlso Not DataRdr.IsDBNull(0)) Then
                bodyStr = DataRdr("health_vault_email").ToString()
            End If

            DataRdr.Close()
        Catch ex As Exception
            If (args.debugMode = "on") Then
                Console.WriteLine(String.Empty)
                Console.WriteLine(ex.ToString)
                Console.WriteLine(String.Empty)
            End If
        End Try

        ' Each token is replaced everywhere it appears. For example, "Code: [SECRET]" becomes
        ' "Code: " followed by the secret code. An empty body stays empty.
        bodyStr = bodyStr.Replace(c_pickupToken, args.PickupUrl)
        bodyStr = bodyStr.Replace(c_secretToken, secretCode)
        bodyStr = bodyStr.Replace(c_signature, signature)
        bodyStr = bodyStr.Replace(c_appId, args.Appid.ToString)

        ' Display names fall back to the address only when the argument is Nothing, not when it is
        ' an empty string.
        Dim toRecipient As New MailRecipient(args.EmailToAddr, If(args.EmailToName, args.EmailToAddr))
        Dim toList As New List(Of MailRecipient)
        toList.Add(toRecipient)
        conn.SendInsecureMessageFromApplication(toList, args.EmailFromAddr, If(args.EmailFromName, args.EmailFromAddr), args.EmailSubject, bodyStr, Nothing)
    End Sub

    ' Reads the Content Type from the registry based on the file extension.
    Private Function GetContentTypeFromPath(ByVal filePath As String) As String
        ' Starts with the octet-stream fallback, so any failed lookup returns it.
        Dim contentType As String = c_defaultContentType

        Dim key As Microsoft.Win32.RegistryKey = Nothing

        Try
            ' We only need to read from the registry.
            Dim extension As String = IO.Path.GetExtension(filePath)
            ' OpenSubKey returns Nothing for an unregistered extension. GetValue then throws, the
            ' empty Catch swallows it, and the fallback stays.
            key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(extension)

            Dim val As Object = key.GetValue(c_valueContentType)
            If (val IsNot Nothing) Then
                contentType = val.ToString
            End If
        Catch ex As Exception
            ' If the file type is unregistered, that is ok.
        Finally
            ' The key is closed in Finally so the handle is released whether or not the lookup
            ' succeeded.
            If (key IsNot Nothing) Then
                key.Close()
            End If
        End Try

        Return contentType
    End Function


    ''' <summary>
    ''' Registers a new application under the given parent app id. It authenticates an offline
    ''' connection, fills ApplicationInfo from the first MU_Setup row and the certificate in the
    ''' startup folder, and grants offline read access to CCR items. It returns the id that
    ''' Provisioner.AddApplication gives back. A failed settings read is printed, and the partly
    ''' filled info is still submitted.
    ''' </summary>
    Public Function CreateApplication(ByVal id As Guid, ByVal url As String, ByVal practiceName As String) As Guid
        Dim cmd As New SqlClient.SqlCommand
        Dim Sql As String
        Dim DataRdr As SqlClient.SqlDataReader
        Dim cert_logo As String = String.Empty
        Dim domain As String = String.Empty
        Dim conn As Web.OfflineWebApplicationConnection
        Dim privacy_statement As String = String.Empty
        Dim terms_of_use As String = String.Empty

        ' Guid.Empty as the offline person id means the connection acts for the application alone,
        ' not on behalf of a record.
        conn = New Web.OfflineWebApplicationConnection(id, url, Guid.Empty)
        conn.Authenticate()

        Dim info As New ApplicationInfo
        Try
            Sql = "select domain, logo_path, privacy_statement, terms_of_use from MU_Setup"
            cmd.CommandTimeout = 90
            cmd.CommandText = Sql
            cmd.Connection = gDBConnection1
            cmd.CommandType = CommandType.Text
            DataRdr = cmd.ExecuteReader()
            ' Only the first MU_Setup row is read. Nulls are checked by ordinal but values are
            ' read by name, so the ordinals must follow the select list: domain 0, logo_path 1,
            ' privacy_statement 2, terms_of_use 3.
            DataRdr.Read()

            If (Not DataRdr.IsDBNull(1)) Then
                cert_logo = DataRdr("logo_path").ToString()
            End If

            If (Not DataRdr.IsDBNull(0)) Then
                domain = DataRdr("domain").ToString()
            End If

            If (Not DataRdr.IsDBNull(2)) Then
                privacy_statement = DataRdr("privacy_statement").ToString()
            End If

            If (Not DataRdr.IsDBNull(3)) Then
                terms_of_use = DataRdr("terms_of_use").ToString()
            End If

            DataRdr.Close()

            info.Name = practiceName
            info.AuthorizationReason = "Cool child application needs authorization to improve your health"
            info.Description = "Cool child application can help you change our lifestyle"
            info.DomainName = domain
            ' logo_path is handed to the constructor with a fixed image/gif content type.
            info.LargeLogo = New ApplicationBinaryConfiguration(cert_logo, "image/gif")
            ' The public key is the raw encoded bytes of the .cer file in the startup folder.
            info.PublicKeys.Add(GetPublicKeyFromPfxOrP12(Application.StartupPath & "\privivo.cer"))
            ' The privacy statement and terms text are turned into bytes with the system's default
            ' ANSI code page and wrapped as in-memory streams.
            info.PrivacyStatement = New ApplicationBinaryConfiguration(New MemoryStream(System.Text.Encoding.Default.GetBytes(privacy_statement)), "text")
            info.TermsOfUse = New ApplicationBinaryConfiguration(New MemoryStream(System.Text.Encoding.Default.GetBytes(terms_of_use)), "text")
            cmd.Parameters.Clear()

        Catch ex As Exception
            Console.WriteLine(String.Empty)
            Console.WriteLine(ex.ToString)
            Console.WriteLine(String.Empty)
        Finally
            ' A read that threw leaves the reader open on the shared connection; the id update needs it closed.
            If (DataRdr IsNot Nothing) Then
                DataRdr.Close()
            End If

            ' Built in Finally, so the CCR read rule is added even when the settings read failed.
            Dim types As New List(Of AuthorizationSetDefinition)
            types.Add(New TypeIdSetDefinition(ItemTypes.CCR.TypeId))
            Dim rule As New AuthorizationRule(HealthRecordItemPermissions.Read, types, Nothing)

            info.OfflineBaseAuthorizations.Add(rule)

        End Try

        Return Provisioner.AddApplication(conn, info) ' add the application to HealthVault

    End Function

    ''' <summary>
    ''' Takes a .cer path and returns only the certificate's raw encoded bytes, with no private key.
    ''' </summary>
    Private Function GetPublicKeyFromPfxOrP12(ByVal fullPathToCerFile As String) As Byte()
        Dim cert As New X509Certificate(fullPathToCerFile)
        Return cert.GetRawCertData
    End Function

    ''' <summary>
    ''' Registers the child application and writes its id to health_vault_id. The update has no
    ''' WHERE clause, so every mu_setup row gets the id. Errors print only in debug mode and exit
    ''' with 1.
    ''' </summary>
    Private Sub CreateChildAppId(ByVal args As DopuArguments)
        Dim cmd As New SqlClient.SqlCommand
        Dim Sql As String
        Dim result As Guid

        Try
            ' The command-line app id acts as the parent that creates the child, and the friendly
            ' name becomes the child's name.
            result = CreateApplication(args.Appid, args.ServiceUrl, args.AppFriendlyName)
            If (args.debugMode = "on") Then
                Console.WriteLine(result)
            End If

            Sql = "update mu_setup set health_vault_id=@health_vault_id"

            cmd.CommandTimeout = 90
            cmd.CommandText = Sql
            cmd.Connection = gDBConnection1
            cmd.CommandType = CommandType.Text
            ' Stored as the GUID's default string form: 32 hex digits in five hyphen-separated
            ' groups.
            cmd.Parameters.AddWithValue("@health_vault_id", result.ToString())
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            gDBConnection1.Close()

        Catch ex As Exception
            If (args.debugMode = "on") Then
                Console.WriteLine(String.Empty)
                Console.WriteLine(ex.ToString)
                Console.WriteLine(String.Empty)
            End If
            Environment.Exit(1)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the item, drops it off, sends the email and returns True. Any exception returns False,
    ''' so Main records the drop-off as failed even when only the email step threw after the package
    ''' was created.
    ''' </summary>
    Private Function Dopu(ByVal args As DopuArguments) As Boolean
        Dim returnStatus As Boolean = False
        Try
            Dim item As HealthRecordItem = LoadItemFromFile(args.TypeGuid, args.FilePath)
            Dim conn As Web.OfflineWebApplicationConnection = New Web.OfflineWebApplicationConnection(args.Appid, args.ServiceUrl, Guid.Empty)
            Dim secret As String = DropOff(args, conn, item)
            ' The signature placed in the email is the application's friendly name.
            Dim signature As String = args.AppFriendlyName
            MaybeSendEmail(args, conn, secret, signature)
            If (args.debugMode = "on") Then
                Console.WriteLine(secret)
            End If
            returnStatus = True
        Catch ex As Exception
            If (args.debugMode = "on") Then
                Console.WriteLine(String.Empty)
                Console.WriteLine(ex.ToString)
                Console.WriteLine(String.Empty)
            End If
        End Try

        Return returnStatus


    End Function

    ''' <summary>
    ''' Reads dbserver, dbname and dbpassword from the appSettings of the .exe.config file in the
    ''' startup folder, then opens gDBConnection1 with the sa login. It returns False when the file
    ''' or the dbserver entry is missing, when that entry has no value attribute, or when the open
    ''' fails. The reason is printed only in debug mode.
    ''' </summary>
    Private Function DataBaseConnect(ByVal args As DopuArguments) As Boolean
        Dim xmlDoc As XmlDocument = New XmlDocument
        Try
            Dim db_connect_str As String
            Dim dbServer As XmlAttribute
            Dim dbName As XmlAttribute

            xmlDoc.Load(Application.StartupPath() & "\privivo.exe.config")

            dbServer = xmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'dbserver']").Attributes("value")

            ' A missing dbname entry is tolerated: the inner Catch leaves dbName Nothing, and the
            ' fixed database name in the first string is used.
            Try
                dbName = xmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'dbname']").Attributes("value")
            Catch ex As Exception
            End Try

            If (dbServer IsNot Nothing) Then
                ' The sa password comes from the dbpassword entry. Without it the outer Catch returns False.
                Dim dbPassword As String = xmlDoc.SelectSingleNode("configuration/appSettings/add[@key = 'dbpassword']").Attributes("value").Value
                db_connect_str = "Server=" + dbServer.Value + ";Database=privivo;UID=sa;Password=" + dbPassword
                ' For example, a dbname value of clinic gives
                ' Server=<dbserver>;Database=clinic;UID=sa;Password=<dbpassword>. An empty value
                ' keeps the fixed name.
                If (dbName IsNot Nothing) Then
                    If (dbName.Value <> "") Then
                        db_connect_str = "Server=" + dbServer.Value & ";Database=" & dbName.Value & ";UID=sa;Password=" & dbPassword
                    End If
                End If

                gDBConnection1 = New SqlConnection(db_connect_str)
                gDBConnection1.Open()

            Else
                If (args.debugMode = "on") Then
                    Console.WriteLine("Did not find DB server.")
                End If

                Return False
            End If

            Return True
        Catch ex As Exception
            If (args.debugMode = "on") Then
                Console.WriteLine(ex.ToString)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs one patient_communication row for the drop-off, with type 'TIME', the server's current
    ''' time, and success 'Y' when flag is True or 'N' otherwise. It runs last in the dopu job and
    ''' closes the shared connection.
    ''' </summary>
    Private Sub UpdateDroff(ByVal args As DopuArguments, ByVal flag As Boolean)
        Dim cmd As New SqlClient.SqlCommand
        Dim Sql As String


        Sql = "insert into patient_communication" & _
            " (patient_id, communication_id, communication_type, create_dt, success) " & _
            " values( @patient_id,@communication_id, 'TIME', getdate(),"
        If (Not flag) Then
            Sql = Sql & "'N')"
        Else
            Sql = Sql & "'Y')"
        End If

        cmd.CommandTimeout = 90
        cmd.CommandText = Sql
        cmd.Connection = gDBConnection1
        cmd.CommandType = CommandType.Text
        cmd.Parameters.AddWithValue("@patient_id", args.patientId)
        cmd.Parameters.AddWithValue("@communication_id", args.dropOffId)
        cmd.ExecuteNonQuery()

        cmd.Parameters.Clear()
        gDBConnection1.Close()


    End Sub

    ''' <summary>
    ''' Replaces the contents of patient_vdt_activity with the portal activity for the period. A
    ''' failed report call or insert leaves the table as it was and exits with 1.
    ''' </summary>
    Private Sub GetHealthVaultStatistic(ByVal args As DopuArguments, ByVal fromDt As Date, ByVal toDt As Date)
        Console.WriteLine("enter function")
        ' The "u" format starts with yyyy-MM-dd, so the first ten characters are the date alone.
        Console.WriteLine(fromDt.ToString("u").Substring(0, 10) + ", " + toDt.ToString("u").Substring(0, 10))
        ' A Date equal to Nothing is DateTime.MinValue. In that case a message box is shown and
        ' the table is left untouched.
        If fromDt = Nothing Then
            MessageBox.Show("Invalid reporting period start date. Please specify a date in mm/dd/yyyy format.")
            Return
        End If
        If toDt = Nothing Then
            MessageBox.Show("Invalid reporting period end date. Please specify a date in mm/dd/yyyy format.")
            Return
        End If
        Try
            Dim cmd As New SqlClient.SqlCommand
            Dim Sql As String
            Sql = "delete from patient_vdt_activity"

            cmd.CommandTimeout = 90
            cmd.CommandText = Sql
            cmd.Connection = gDBConnection1
            cmd.CommandType = CommandType.Text
            ' The delete and the inserts are one transaction. On a failure the process exits without
            ' committing, and the server rolls it back.
            cmd.Transaction = gDBConnection1.BeginTransaction()
            ' Every row is deleted first, so after the commit the table holds only this period's
            ' activity.
            cmd.ExecuteNonQuery()


            ' The end is stretched to 23:59:59 of its day so the whole last day counts. The start
            ' keeps its own time, which is midnight for a date-only argument.
            Dim reportDateRange As New DateRange(fromDt, New DateTime(toDt.Year, toDt.Month, toDt.Day, 23, 59, 59))
            Dim conn As Web.OfflineWebApplicationConnection = New Web.OfflineWebApplicationConnection(args.Appid, args.ServiceUrl, Guid.Empty)
            ' retrieve PatientActivity 
            Dim listOfActions As IEnumerable(Of PatientActivity) = conn.GetMeaningfulUseVDTReport(reportDateRange)

            ' One row is inserted per returned activity, each stamped with the same period bounds.
            ' A patient with several activities gets several rows.
            For Each activity As PatientActivity In listOfActions
                Sql = "insert into patient_vdt_activity (patient_id, from_dt, to_dt, create_dt) values ("
                Sql = Sql + "@patient_id,@from_dt,@to_dt,getdate())"
                ' The text and parameters are reset on each pass because the same command object
                ' carried the delete and remains enlisted in the transaction.
                cmd.CommandText = Sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@patient_id", activity.PatientId)
                ' Bounds are stored as yyyy-MM-dd strings rather than Date values, so conversion
                ' is left to the column type.
                cmd.Parameters.AddWithValue("@from_dt", fromDt.ToString("u").Substring(0, 10))
                cmd.Parameters.AddWithValue("@to_dt", toDt.ToString("u").Substring(0, 10))
                cmd.ExecuteNonQuery()
            Next
            ' The commit must come before Close, because closing a connection with an open
            ' transaction rolls it back.
            cmd.Transaction.Commit()
            gDBConnection1.Close()

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Environment.Exit(1)
        End Try
        Console.WriteLine("endfunction")
    End Sub
End Module
