' Turns "name=value" command-line arguments into public fields, then checks whether enough of them
' are set to build a drop-off package, and can print the usage text. ParseArguments must run
' before ValidArguments, because validation reads only the fields that parsing fills.
' ValidArguments first checks the required set for every command. It adds the answer, file, ID and
' email checks only when the command is "dopu". When debugMode is "on", it writes a console
' message naming the first check that failed.
Imports System.IO

Class DopuArguments

    ''' <summary>
    ''' Only the exact, case-sensitive value "dopu" turns on the stricter checks in ValidArguments.
    ''' </summary>
    Public commandType As String
    ''' <summary>
    ''' Failure messages are written only when this is exactly "on"; "ON" or "true" keeps them
    ''' silent.
    ''' </summary>
    Public debugMode As String
    Public dropOffId As String
    Public patientId As String


    ''' <summary>
    ''' Guid.Empty stands for both "not given" and "given but unparsable", because ParseGuid returns
    ''' Guid.Empty on bad input.
    ''' </summary>
    Public Appid As Guid = Guid.Empty
    Public AppFriendlyName As String = Nothing
    Public ServiceUrl As String = Nothing
    Public Question As String = Nothing
    Public Answer As String = Nothing
    Public FilePath As String = Nothing
    Public TypeGuid As Guid = Guid.Empty

    ' Optionally send an email
    Public EmailBodyPath As String = Nothing
    ''' <summary>
    ''' The email fields are checked only for the "dopu" command, and only the to-address,
    ''' from-address and subject are checked there; the names and body path may stay Nothing.
    ''' </summary>
    Public EmailToAddr As String = Nothing
    Public EmailFromAddr As String = Nothing
    Public EmailToName As String = Nothing
    Public EmailFromName As String = Nothing
    Public EmailSubject As String = Nothing
    Public PickupUrl As String = Nothing

    ' Constants
    Private Const c_argAppid As String = "appid"
    ''' <summary>
    ''' Keys are compared after lowercasing, so these constants must stay lowercase or they will
    ''' never match.
    ''' </summary>
    Private Const c_argServiceUrl As String = "url"
    Private Const c_argQuestion As String = "question"
    Private Const c_argAnswer As String = "answer"
    Private Const c_argFile As String = "file"
    Private Const c_argAppName As String = "name"
    Private Const c_argTypeGuid As String = "type"
    Private Const c_argPickupLink As String = "pickup"
    Private Const c_argEmailPath As String = "email"
    Private Const c_argEmailToAddr As String = "to-addr"
    Private Const c_argEmailFromAddr As String = "from-addr"
    Private Const c_argEmailToName As String = "to-name"
    Private Const c_argEmailFromName As String = "from-name"
    Private Const c_argEmailSubject As String = "subject"

    ''' <summary>
    ''' These four keys fill the lowercase fields above and take part in the same Select Case as the
    ''' rest.
    ''' </summary>
    Private Const c_commandType As String = "command"
    Private Const c_debugMode As String = "debug"
    Private Const c_dropOffId As String = "dropoffid"
    Private Const c_patientId As String = "patientid"

    ''' <summary>
    ''' Answers shorter than this fail for "dopu": a 5-character answer is rejected and a
    ''' 6-character one passes, which matches the "&gt; 5 chars" in the usage text.
    ''' </summary>
    Private Const c_minAnswerLength As Integer = 6

    Public Sub ParseArguments(ByVal args As String())

        For Each arg As String In args

            ' Find the '=' in the "argument=value" pair
            Dim equalPos As Integer
            equalPos = arg.IndexOf("="c)
            If equalPos = -1 Then
                ' No argument
                Continue For
            End If

            ' Parse the pair
            Dim argument As String
            ' Only the key is lowercased, so "APPID=..." matches, while the value keeps its case.
            argument = arg.Substring(0, equalPos).ToLower()

            Dim value As String
            ' "file=" gives an empty string rather than Nothing, so a present but empty value
            ' passes the "Is Nothing" checks in ValidArguments.
            value = arg.Substring(equalPos + 1)

            ' Unknown keys fall through without effect, and a repeated key overwrites the earlier
            ' value, so the last one wins.
            Select Case argument

                Case c_argAppid
                    Appid = ParseGuid(value)
                Case c_argAppName
                    AppFriendlyName = value
                Case c_argServiceUrl
                    ServiceUrl = value
                Case c_argPickupLink
                    PickupUrl = value
                Case c_argQuestion
                    Question = value
                Case c_argAnswer
                    Answer = value
                Case c_argFile
                    FilePath = value
                Case c_argTypeGuid
                    TypeGuid = ParseGuid(value)
                Case c_argEmailPath
                    EmailBodyPath = value
                Case c_argEmailToAddr
                    EmailToAddr = value
                Case c_argEmailFromAddr
                    EmailFromAddr = value
                Case c_argEmailToName
                    EmailToName = value
                Case c_argEmailFromName
                    EmailFromName = value
                Case c_argEmailSubject
                    EmailSubject = value
                Case c_commandType
                    commandType = value
                Case c_debugMode
                    debugMode = value
                Case c_dropOffId
                    dropOffId = value
                Case c_patientId
                    patientId = value

            End Select

        Next

    End Sub

    Public Function ValidArguments() As Boolean

        ' This required set applies to every command type, and it is checked before any "dopu"
        ' checks.
        If Appid = Guid.Empty OrElse _
            AppFriendlyName Is Nothing OrElse _
            ServiceUrl Is Nothing OrElse _
            Question Is Nothing OrElse _
            Answer Is Nothing OrElse _
            FilePath Is Nothing OrElse _
            TypeGuid = Guid.Empty Then

            If debugMode = "on" Then
                Console.WriteLine("failed missing parameter.")
            End If

            Return False

        End If

        ' Other command values, or a missing command, return True once the required set is
        ' present.
        If commandType = "dopu" Then

            ' Validate answer
            If Answer.Length < c_minAnswerLength Then
                If debugMode = "on" Then
                    Console.WriteLine("failed answer length.")
                End If

                Return False
            End If

            ' Valid file path
            If Not File.Exists(FilePath) Then
                If debugMode = "on" Then
                    Console.WriteLine("failed to find ccr: " & FilePath)
                End If

                Return False
            End If

            ' For a String, "= Nothing" in VB is also true for an empty string, so "dropoffid=" is
            ' treated as unset, unlike the "Is Nothing" checks above.
            If dropOffId = Nothing Then
                If debugMode = "on" Then
                    Console.WriteLine("drop-off ID not set.")
                End If

                Return False
            End If

            If patientId = Nothing Then
                If debugMode = "on" Then
                    Console.WriteLine("no patient ID found.")
                End If

                Return False
            End If

            ' Uses "Is Nothing", so an empty "subject=" still passes.
            If EmailToAddr Is Nothing OrElse _
                    EmailFromAddr Is Nothing OrElse _
                    EmailSubject Is Nothing OrElse _
                    PickupUrl Is Nothing Then
                If debugMode = "on" Then
                    Console.WriteLine("failed email address.")
                End If

                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' The text describes the arguments but is not generated from the constants, so renaming a key
    ''' means editing both places.
    ''' </summary>
    Public Sub WriteUsage()

        Console.WriteLine(String.Empty)
        Console.WriteLine(String.Empty)
        Console.WriteLine("Usage: DOPU.EXE arg1=val1 ... argN=valueN")
        Console.WriteLine(String.Empty)
        Console.WriteLine("Creates a drop-off package that a patient can")
        Console.WriteLine("add to their HealthVault account. If 'type'")
        Console.WriteLine("is the 'File' data type, the contents of ")
        Console.WriteLine("'file' will be added as a document, otherwise")
        Console.WriteLine("'file' must contain valid XML for the type")
        Console.WriteLine("specified. All these arguments are required:")
        Console.WriteLine(String.Empty)
        Console.WriteLine("    appid:    Application Identifier")
        Console.WriteLine("    name:     Application Friendly Name")
        Console.WriteLine("    url:      HealthVault Service URL")
        Console.WriteLine("    question: Challenge question")
        Console.WriteLine("    answer:   Challenge answer (> 5 chars)")
        Console.WriteLine("    file:     Path to item to add")
        Console.WriteLine("    type:     Data type GUID in file")
        Console.WriteLine(String.Empty)
        Console.WriteLine("File: bd0403c5-4ae2-4b0e-a8db-1888678e4528")
        Console.WriteLine("CCR: 1e1ccbfc-a55d-4d91-8940-fa2fbf73c195")
        Console.WriteLine("CCD: 9c48a2b8-952c-4f5a-935d-f3292326bf54")
        Console.WriteLine("(note any valid type is acceptable)")
        Console.WriteLine(String.Empty)
        Console.WriteLine("If you would like to automatically send ")
        Console.WriteLine("email with the secret code, add all of these")
        Console.WriteLine("arguments as well:")
        Console.WriteLine(String.Empty)
        Console.WriteLine("    email:     Path to email body template")
        Console.WriteLine("    to-addr:   email address to receive code")
        Console.WriteLine("    to-name:   friendly name to receive code")
        Console.WriteLine("    from-addr: email sender address")
        Console.WriteLine("    from-name: email sender name")
        Console.WriteLine("    subject:   email subject")
        Console.WriteLine("    pickup:    HV URL for pickup")
        Console.WriteLine(String.Empty)
        Console.WriteLine("Note that from-addr should ONLY include ")
        Console.WriteLine("the portion of the email address before the ")
        Console.WriteLine("@ sign. The domain will be appended ")
        Console.WriteLine("automatically based on application settings.")
        Console.WriteLine(String.Empty)
        Console.WriteLine("The email body template should be text; when ")
        Console.WriteLine("sent, the token [SECRET] (with brackets) ")
        Console.WriteLine("will be replaced with the secret code and ")
        Console.WriteLine("[PICKUP] will be replaced with the pickup ")
        Console.WriteLine("link specified on the command line.")
        Console.WriteLine(String.Empty)

    End Sub

    ''' <summary>
    ''' Any value the Guid constructor rejects, such as "abc", is swallowed and gives Guid.Empty,
    ''' which ValidArguments then reports as a missing parameter.
    ''' </summary>
    Private Function ParseGuid(ByVal strGuid As String) As Guid

        Dim parsedGuid As Guid = Guid.Empty

        Try
            parsedGuid = New Guid(strGuid)
        Catch
        End Try

        Return parsedGuid

    End Function

End Class
