Imports System.IO
Imports cls_Check_Client_Status
Imports Xunit

' The module state (dtClientList, the key, the main path, the WebClient) is shared by every test.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared with DownloadTests, which builds its requests and saved lists through NewRequest
''' and SaveTwoClients.
''' </summary>
Public Module ListFiles
    ''' <summary>
    ''' Used as prKey and in the encryption test, whose expected output "fstjq" is worked out from
    ''' these four values.
    ''' </summary>
    Public ReadOnly Key() As Integer = {3, 7, 11, 5}

    ' A request as a host makes it: the test key, and a new folder of its own as prMainPath.
    Public Function NewRequest() As ClientStatusRequest
        Dim Req As New ClientStatusRequest
        Req.prKey = Key
        ' A random folder keeps each test's files apart. The trailing separator is needed because
        ' paths are built by appending a file name to prMainPath.
        Req.prMainPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName & Path.DirectorySeparatorChar
        Return Req
    End Function

    ' Two clients, built as a host builds them, saved as prMainPath & "cl_lst.ttt"; then no list is held.
    Public Sub SaveTwoClients(ByVal Req As ClientStatusRequest)
        ' The list date is written day-month-year. The loaded list reports it as 31 December 2027
        ' in FileExp.
        dtClientList = CreateNewTable("31-12-27")
        ' AddClient adds rows through dvClientList, so the view must belong to the new table
        ' first.
        dvClientList = dtClientList.DefaultView
        AddClient("AAA-1", Status_Forever, "Haifa", "Dana" & vbCrLf & "Levi", "15-6-28", "False")
        AddClient("BBB-2", Status_Time_Limited, "", "Omer", "1-2-29", "True")
        SaveClientListTable(Req.prMainPath & "cl_lst.ttt")
        Assert.True(File.Exists(Req.prMainPath & "cl_lst.ttt")) ' else prLocalFilename would stop at a MsgBox
        dtClientList = Nothing
        dvClientList = Nothing
    End Sub

    Private Sub AddClient(ByVal Code As String, ByVal Status As String, ByVal City As String, ByVal Name As String, ByVal Expiration As String, ByVal EnableDry As String)
        ' The next ID after the largest one in the table. The tests expect "000000" for the first
        ' client and "000001" for the second.
        Dim ID As String = Id_Format_INT(MaxID(cn_client_ID) + 1)
        Dim Row As DataRowView = dvClientList.AddNew()
        ' Runs before the assignments below, so their values are the ones left in the row.
        SetDefaultEvent(Row)
        Row(cn_client_ID) = ID
        Row(cn_client_Serial_Code) = Code
        Row(cn_status) = Status
        Row(cn_client_city) = City
        Row(cn_client_name) = Name
        Row(cn_expiration_date) = Expiration
        Row(cn_EnableDryContact) = EnableDry
        ' Commits the row started by AddNew to the table. Until then it is only a pending edit of
        ' the view.
        Row.EndEdit()
    End Sub
End Module

Public Class ClientListTests

    <Fact>
    Public Sub SavedListIsLoadedAndAnswersEachClient()
        Dim Req = NewRequest()
        SaveTwoClients(Req)
        Req.prLocalFilename = "cl_lst.ttt"
        ' Dry starts True so that the False asserted for AAA-1 shows that GetClientStatus wrote
        ' it.
        Dim Details As String = "", FileExp, ClientExp As Date, ID As String = "", Dry As Boolean = True

        Assert.Equal(Status_Forever, Req.GetClientStatus("AAA-1", Details, FileExp, ClientExp, ID, Dry))
        ' Details holds the status line, city, name (with its own line break kept), ID and a blank
        ' line. BBB-2 below shows that an empty city still takes a line.
        Assert.Equal("Status: Status_Forever" & vbCrLf & "Haifa" & vbCrLf & "Dana" & vbCrLf & "Levi" & vbCrLf & "000000" & vbCrLf & vbCrLf, Details)
        Assert.Equal(New Date(2027, 12, 31), FileExp)
        Assert.Equal(New Date(2028, 6, 15), ClientExp)
        Assert.Equal("000000", ID)
        Assert.False(Dry)

        Assert.Equal(Status_Time_Limited, Req.GetClientStatus("BBB-2", Details, FileExp, ClientExp, ID, Dry))
        Assert.Equal("Status: Time_Limited" & vbCrLf & vbCrLf & "Omer" & vbCrLf & "000001" & vbCrLf & vbCrLf, Details)
        Assert.Equal(New Date(2029, 2, 1), ClientExp)
        Assert.Equal("000001", ID)
        Assert.True(Dry)
    End Sub

    <Fact>
    Public Sub NoListGivesNoFileAndUnknownCodesUnregistered()
        Dim Req = NewRequest()
        Dim Details As String = "", FileExp, ClientExp As Date, ID As String = ""
        ' An empty file under prLocalFilename counts as no list at all.
        File.WriteAllText(Req.prMainPath & "cl_lst.ttt", "")
        Req.prLocalFilename = "cl_lst.ttt"
        Assert.Equal(Status_No_File, Req.GetClientStatus("AAA-1", Details, FileExp, ClientExp, ID))

        SaveTwoClients(Req)
        Req.prLocalFilename = "cl_lst.ttt"
        ' A blank code matches no client, just like an unknown one.
        Assert.Equal(Status_Unregistered, Req.GetClientStatus(" ", Details, FileExp, ClientExp, ID))
        Assert.Equal(Status_Unregistered, Req.GetClientStatus("ZZZ-9", Details, FileExp, ClientExp, ID))
        Assert.Equal("", Details)
    End Sub

    <Fact>
    Public Sub ClientStatusReceivedCarriesWhatGetClientStatusReturns()
        Dim Req = NewRequest()
        SaveTwoClients(Req)
        Req.prLocalFilename = "cl_lst.ttt"
        Dim Heard As New List(Of Object())
        AddHandler Req.client_status_received, Sub(S, D, F, C, I, E) Heard.Add({S, D, F, C, I, E})
        For Each Code In {"BBB-2", "ZZZ-9"}
            Dim Details As String = "", FileExp, ClientExp As Date, ID As String = "", Dry As Boolean
            Dim Status = Req.GetClientStatus(Code, Details, FileExp, ClientExp, ID, Dry)
            ' The event is raised with the same six values that GetClientStatus returns and writes
            ' back, checked after each call.
            Assert.Equal(New Object() {Status, Details, FileExp, ClientExp, ID, Dry}, Heard.Last)
        Next
        Assert.Equal({Status_Time_Limited, Status_Unregistered}, Heard.Select(Function(H) H(0)))
    End Sub

    <Fact>
    Public Sub EncryptionShiftsByTheKeyAndRoundTrips()
        Dim Text = "client~~list>>" & New String("x"c, 600) & ChrW(32000) & ChrW(40000)
        Dim Ene = ENECRYPTION(Text, Key, False)
        ' Each character moves up by the key value at its position, with the key repeating: c+3=f,
        ' l+7=s, i+11=t, e+5=j, n+3=q.
        Assert.StartsWith("fstjq", Ene)
        ' The last two characters come out unchanged.
        Assert.EndsWith(ChrW(32000) & ChrW(40000), Ene)
        Assert.Equal(Text, ENECRYPTION(Ene, Key, True))
    End Sub

    <Fact>
    Public Sub TicksConvertToDaysSecondsAndMinutes()
        Dim Ticks = New TimeSpan(2, 3, 4, 5).Ticks
        Assert.Equal(2, TicksToDays(Ticks))
        ' 2 days 3 h 4 min 5 s is 172800 + 10800 + 240 + 5 = 183845 seconds. Then 183845 / 60 =
        ' 3064.08, cut down to 3064 minutes.
        Assert.Equal(183845L, TicksToSeconds(Ticks))
        Assert.Equal(3064L, TicksToMintues(Ticks))
    End Sub

End Class
