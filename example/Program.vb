Imports System.Windows.Forms
Imports cls_Check_Client_Status

' A host program's part: downloads the client list from the address given first,
' then prints the status of each serial code given after it.
Module Program
    ''' <summary>
    ''' Handed to the request as prKey before the list is requested.
    ''' </summary>
    Public ReadOnly ExampleKey() As Integer = {17, 4, 9, 23, 2, 11}
    ''' <summary>
    ''' Nothing until Clients_List_Downloaded is raised. The handler below then sets it to the
    ''' reported result, which ends the wait in Main.
    ''' </summary>
    Private ListDownloaded As Boolean?

    Sub Main(ByVal args() As String)
        Dim Req As New ClientStatusRequest
        Req.prKey = ExampleKey
        Req.prMainPath = AppDomain.CurrentDomain.BaseDirectory
        ' The first argument is required. With no arguments, args(0) throws
        ' IndexOutOfRangeException.
        Req.prWeb_Address = args(0)
        AddHandler Req.Clients_List_Downloaded, Sub(OK) ListDownloaded = OK
        Req.clients_List_request()
        ' Polls every 20 ms and lets Application.DoEvents handle pending messages. There is no
        ' timeout, so Main waits for as long as the event is not raised.
        Do While ListDownloaded Is Nothing
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Console.WriteLine("Client list downloaded: " & ListDownloaded.ToString)

        For Each Code In args.Skip(1)
            ' Declared inside the loop, so each code starts from blank outputs rather than the
            ' previous code's values.
            Dim Details As String = "", FileExp As Date = Nothing, ClientExp As Date = Nothing, ID As String = "", Dry As Boolean = False
            Console.WriteLine(Code & ": " & Req.GetClientStatus(Code, Details, FileExp, ClientExp, ID, Dry))
            Console.WriteLine("  client ID " & ID & ", client expires " & ClientExp.ToString("yyyy-MM-dd") &
                              ", list expires " & FileExp.ToString("yyyy-MM-dd") & ", dry contact " & Dry.ToString)
            Console.Write(Details)
        Next
    End Sub
End Module
