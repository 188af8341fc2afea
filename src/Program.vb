' Drops off one health record item through HealthVault and prints the secret code. Main loads the
' item from a file, creates a connect package on an offline connection, writes the secret to
' standard output, and, when an email body file is given, emails the pickup details on the same
' connection. Invalid arguments exit with 1, and any exception during these steps prints the error
' and exits with 2.
Imports System
Imports System.Collections.Generic
Imports Microsoft.Health
Imports Microsoft.Health.ApplicationProvisioning
Imports Microsoft.Health.ItemTypes
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Holds only shared members, with Main as the entry point.
''' </summary>
Class Program

    Private Const c_valueContentType As String = "Content Type"
    Private Const c_defaultContentType As String = "application/octet-stream"
    ''' <summary>
    ''' Type id that selects the File item path. Any other id is loaded as XML.
    ''' </summary>
    Private Shared ReadOnly c_typeGuidFile As New Guid("5bf4843d-653f-4fb9-bb36-3176ab9bc973")
    ''' <summary>
    ''' Tokens replaced in the email body file with the pickup URL and the secret code.
    ''' </summary>
    Private Const c_pickupToken As String = "[PICKUP]"
    Private Const c_secretToken As String = "[SECRET]"

    Public Shared Sub Main(ByVal argsList As String())


        Dim args As New DopuArguments
        args.ParseArguments(argsList)

        If (Not args.ValidArguments) Then
            args.WriteUsage()
            Environment.Exit(1)
        End If

        Dim exitCode As Integer = 0

        Try
            Dim item As HealthRecordItem = LoadItemFromFile(args.TypeGuid, args.FilePath)
            ' Guid.Empty as the offline person id means the connection acts for the application,
            ' not on behalf of a record.
            Dim conn As Web.OfflineWebApplicationConnection = New Web.OfflineWebApplicationConnection(args.Appid, args.ServiceUrl, Guid.Empty)
            Dim secret As String = DropOff(args, conn, item)
            ' The secret is printed as soon as the package exists, so a failed email still leaves
            ' it on the first line of standard output; on success it is the only line.
            Console.WriteLine(secret)
            MaybeSendEmail(args, conn, secret)
        Catch ex As Exception
            Console.WriteLine(String.Empty)
            Console.WriteLine(ex.ToString)
            Console.WriteLine(String.Empty)
            exitCode = 2
        End Try

        Environment.Exit(exitCode)
    End Sub

    ' Turns the arguments into the HealthRecordItem needed by ConnectPackage.Create
    Private Shared Function LoadItemFromFile(ByVal typeGuid As System.Guid, ByVal filePath As String) As HealthRecordItem
        Dim item As HealthRecordItem

        ' A matching type id builds a File item with a content type found by extension. Otherwise
        ' the file must hold the item's XML, and malformed XML throws, which Main turns into exit
        ' code 2.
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
    Private Shared Function DropOff(ByVal args As DopuArguments, ByVal conn As Web.OfflineWebApplicationConnection, ByVal item As HealthRecordItem) As String
        Dim items As New List(Of HealthRecordItem)
        items.Add(item)

        ' A new GUID serves as the package's external id on every run.
        Return Package.ConnectPackage.Create(conn, args.AppFriendlyName, args.Question, args.Answer, System.Guid.NewGuid.ToString, items)
    End Function

    Private Shared Sub MaybeSendEmail(ByVal args As DopuArguments, ByVal conn As Web.OfflineWebApplicationConnection, ByVal secretCode As String)
        ' No body path means no email, and the printed secret is then the only output.
        If (args.EmailBodyPath Is Nothing) Then
            Return
        End If

        Dim body As String = IO.File.ReadAllText(args.EmailBodyPath)
        ' Tokens are replaced wherever they occur. For example, "Code: [SECRET]" becomes "Code: "
        ' plus the secret code, and other bracketed text is left as is.
        body = body.Replace(c_pickupToken, args.PickupUrl)
        body = body.Replace(c_secretToken, secretCode)

        ' Display names fall back to the address only when the argument is Nothing, not when it is
        ' empty.
        Dim toRecipient As New MailRecipient(args.EmailToAddr, If(args.EmailToName, args.EmailToAddr))
        Dim toList As New List(Of MailRecipient)
        toList.Add(toRecipient)
        conn.SendInsecureMessageFromApplication(toList, args.EmailFromAddr, If(args.EmailFromName, args.EmailFromAddr), args.EmailSubject, body, Nothing)
    End Sub

    ' Reads the Content Type from the registry based on the file extension.
    Private Shared Function GetContentTypeFromPath(ByVal filePath As String) As String
        Dim contentType As String = Program.c_defaultContentType

        Dim key As RegistryKey = Nothing

        Try
            ' We only need to read from the registry.
            Dim extension As String = IO.Path.GetExtension(filePath)
            ' An unregistered extension makes OpenSubKey return Nothing, so GetValue throws and
            ' the bare Catch keeps the octet-stream fallback.
            key = Registry.ClassesRoot.OpenSubKey(extension)

            Dim val As Object = key.GetValue(Program.c_valueContentType)
            If (val IsNot Nothing) Then
                contentType = val.ToString
            End If
        Catch
            ' If the file type is unregistered, that is ok.
        Finally
            If (key IsNot Nothing) Then
                key.Close()
            End If
        End Try

        Return contentType
    End Function


End Class
