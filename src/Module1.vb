' Reads host names from a text file given at the console and pings each one asynchronously with a
' user-chosen timeout. Each name is printed in green when the echo succeeds and in red when the
' reply fails or an error occurs. Main starts the pings without waiting for them, then blocks on a
' key press. Results arrive through PingResult in completion order, not file order, and a shared
' lock keeps each colour change together with its line.
Imports System.Net.NetworkInformation
Imports System.IO
Module Module1

    ''' <summary>
    ''' Lets only one completion at a time set the colour and write, so colour and text of two hosts
    ''' cannot interleave.
    ''' </summary>
    Private ReadOnly ConsoleLock As New Object

    Sub Main()
        Console.Title = "Developed by www.toolsite.example"
        Dim MyHosts As New List(Of String)
        ' An upper bound of 20 gives a 21-byte payload, which is sent with every echo request.
        Dim PingBuffer As Byte() = New Byte(20) {0, 10, 20, 30, 40, 50, 60, 70, 80, 90, 100, 110, 120, 130, 140, 150, 160, 170, 180, 190, 200}
        Dim sHostsFile As String
        Dim iTimeOut As Integer
        Dim MyPing As Ping = Nothing
        Console.ForegroundColor = ConsoleColor.Yellow
        Console.WriteLine("Visit wwww.toolsite.example to find free administrator tools")
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine("Drag and Drop the txt file that contains hosts names (one per line) then press Enter")
        sHostsFile = Console.ReadLine
        ' Dragged paths may arrive wrapped in quotes, and File.Exists would not find the file with
        ' them.
        sHostsFile = sHostsFile.Replace(ControlChars.Quote, "")
        ' Asks again until the timeout is a whole number of milliseconds, not negative.
        Do
            Console.Write("Insert timeout in milliseconds :")
        Loop Until Integer.TryParse(Console.ReadLine, iTimeOut) AndAlso iTimeOut >= 0
        Console.ForegroundColor = ConsoleColor.Red
        Console.Write("Red=Dead        ")
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine("Green=Live")
        Console.ForegroundColor = ConsoleColor.White
        ' When the file is missing, MyHosts stays empty and no ping is sent.
        If File.Exists(sHostsFile) Then
            Try
                Dim strLine As String
                Dim reader As StreamReader
                reader = New StreamReader(sHostsFile)
                Dim FileLines As ArrayList = New ArrayList()
                Do While reader.Peek <> -1
                    FileLines.Add(reader.ReadLine())
                Loop
                ' Blank lines name no host; Ping throws for an empty name.
                For Each strLine In FileLines
                    If strLine <> "" Then MyHosts.Add(strLine)
                Next
                reader.Close()
                reader.Dispose()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If


        For Each MyHost As String In MyHosts
            MyPing = New Ping
            AddHandler MyPing.PingCompleted, AddressOf PingResult
            ' The host name is passed as user state so PingResult can print it.
            MyPing.SendAsync(MyHost, iTimeOut, PingBuffer, MyHost)
        Next
        Console.WriteLine("")
        Console.ReadKey(True)

    End Sub

    Private Sub PingResult(ByVal sender As Object, ByVal e As PingCompletedEventArgs)
        SyncLock ConsoleLock
            ' An exception, for example a name that cannot be resolved, is shown in red like a
            ' failed reply.
            If Not e.Error Is Nothing Then 'check for error
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(e.UserState.ToString)
            Else
                If e.Reply.Status = IPStatus.Success Then 'Reached successfully
                    Console.ForegroundColor = ConsoleColor.Green
                    Console.WriteLine(e.UserState.ToString) 'Hosts Name
                Else
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(e.UserState.ToString)
                End If
            End If
        End SyncLock

        ' Each Ping serves exactly one host, so it is unhooked and disposed once its result is
        ' printed.
        Dim CompletedPing As Ping = DirectCast(sender, Ping)
        RemoveHandler CompletedPing.PingCompleted, AddressOf PingResult
        CompletedPing.Dispose()

    End Sub

End Module
