' Stand-in for the HealthVault platform: a small HTTP server on 127.0.0.1 that answers the SDK
' replacement in stubs/HealthVault. It keeps what it is sent in its data folder (packages/,
' messages/, applications/, one XML file each), makes new secret codes and application ids,
' answers the VDT report from activity.txt in that folder (lines "patient-id,yyyy-MM-dd[ HH:mm]") and
' accepts any application id: sign-in is not rebuilt.
Imports System.Net

Public Module HealthVaultServer

    ' Usage: HealthVaultServer http://127.0.0.1:PORT/ DATA-FOLDER
    Sub Main(ByVal args As String())
        Start(args(0), args(1))
        Console.WriteLine("HealthVault stand-in listening on " & args(0) & ", data in " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal prefix As String, ByVal dataFolder As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim worker As New Threading.Thread(Sub() Serve(listener, dataFolder)) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve(ByVal listener As HttpListener, ByVal dataFolder As String)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String
            Try
                Using reader As New IO.StreamReader(context.Request.InputStream, Text.Encoding.UTF8)
                    answer = Reply(XElement.Parse(reader.ReadToEnd()), dataFolder)
                End Using
            Catch ex As Exception
                context.Response.StatusCode = 500
                answer = ex.Message
            End Try
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Reply(ByVal request As XElement, ByVal dataFolder As String) As String
        Select Case request.Name.LocalName
            Case "authenticate"
                Return "ok"
            Case "package"
                Return Keep(request, dataFolder, "packages", Guid.NewGuid.ToString("N").Substring(0, 12).ToUpperInvariant)
            Case "message"
                Keep(request, dataFolder, "messages", Guid.NewGuid.ToString)
                Return "ok"
            Case "application"
                Return Keep(request, dataFolder, "applications", Guid.NewGuid.ToString)
            Case "vdt-report"
                Dim first As Date = CDate(request.@start), last As Date = CDate(request.@end)
                Dim activities As New XElement("activities")
                For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(dataFolder, "activity.txt"))
                    Dim fields As String() = line.Split(","c)
                    If fields.Length < 2 Then Continue For
                    Dim day As Date = Date.Parse(fields(1), Globalization.CultureInfo.InvariantCulture)
                    If day >= first AndAlso day <= last Then activities.Add(<activity patient=<%= fields(0).Trim %> date=<%= day %>/>)
                Next
                Return activities.ToString
        End Select
        Throw New InvalidOperationException("unknown request " & request.Name.LocalName)
    End Function

    ' Stores the request under the new id, which is answered.
    Private Function Keep(ByVal request As XElement, ByVal dataFolder As String, ByVal kind As String, ByVal id As String) As String
        Dim folder As String = IO.Path.Combine(dataFolder, kind)
        IO.Directory.CreateDirectory(folder)
        request.Save(IO.Path.Combine(folder, id & ".xml"))
        Return id
    End Function

End Module
