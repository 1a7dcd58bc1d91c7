Imports System.Windows.Forms
Imports System.Net

Public Class ClientStatusRequest

    Private Timer1 As Windows.Forms.Timer
    Public Event client_status_received(ByVal Client_Status As String, ByVal Details As String, ByVal File_Expiration_date As Date, ByVal Client_Expiration_date As Date, ByVal Client_ID As String, ByVal EnableDryContact As Boolean)
    Public Event Clients_List_Downloaded(ByVal OK As Boolean)

    Private myClientsListDownloaded As Boolean = False
    Private myInternetConnction As Boolean = False


    Public Sub New()
        Timer1 = New Windows.Forms.Timer()
        Timer1.Interval = 10000
        Timer1.Enabled = False
        AddHandler Timer1.Tick, AddressOf Timer1_Tick
        AddHandler webClient.DownloadStringCompleted, AddressOf Clients_List_Download_Completed

    End Sub

    ''' <summary>
    ''' Fires 10 seconds after a download starts unless the completed handler stops it first. It
    ''' abandons the request, clears the connection flag and reports failure.
    ''' </summary>
    Private Sub Timer1_Tick()

        ' The completed handler still runs after a cancel, and reading e.Result there throws, so
        ' that handler's catch path also clears both flags.
        Call webClient.CancelAsync()
        myInternetConnction = False
        Timer1.Enabled = False
        RaiseEvent Clients_List_Downloaded(False)

    End Sub

    ''' <summary>
    ''' The downloaded flag is cleared before the request starts, so it stays False until a list is
    ''' decrypted, validated and saved.
    ''' </summary>
    Public Sub clients_List_request()
        myClientsListDownloaded = False
        Call DownloadStringInBackground(myWebAddress)

    End Sub

    Public Property prClientsListDownloaded() As Boolean
        Get
            Return myClientsListDownloaded
        End Get
        Set(ByVal value As Boolean)
            myClientsListDownloaded = value
        End Set
    End Property

    Public Property prInternetConnction() As Boolean
        Get
            Return myInternetConnction
        End Get
        Set(ByVal Value As Boolean)
            myInternetConnction = Value
        End Set
    End Property


    ''' <summary>
    ''' Only one request runs at a time. If the client is busy, failure is reported at once and the
    ''' running download is left alone.
    ''' </summary>
    Private Sub DownloadStringInBackground(ByVal address As String)

        If webClient.IsBusy Then
            RaiseEvent Clients_List_Downloaded(False)
        Else
            ' The timeout is started before the request is issued. If setup throws, the message
            ' box is shown and the timer's tick later reports the failure.
            Timer1.Enabled = True
            Try
                ' Disabling the cache and sending no-cache makes every request fetch the current
                ' list instead of a stored copy.
                webClient.CachePolicy = New Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
                webClient.Headers.Add("Cache-Control", "no-cache")
                webClient.Encoding = System.Text.Encoding.UTF8
                webClient.DownloadStringAsync(New Uri(address))

            Catch ex As Exception
                MsgBox(ex.Message, , "DownloadStringInBackground")
            End Try
        End If

    End Sub

    Private Sub Clients_List_Download_Completed(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
        Try
            Dim EneStr As String
            ' Result rethrows any download error or cancellation, which routes those cases to the
            ' catch below.
            EneStr = e.Result()

            If EneStr.Trim = "" Then
                myClientsListDownloaded = False
                myInternetConnction = False
                RaiseEvent Clients_List_Downloaded(False)
            Else
                If UpdateDataTable(EneStr) Then
                    ' The still-encrypted text is written to disk, which is the same form the
                    ' prLocalFilename setter reads back through UpdateDataTable.
                    Call SaveUnicodeTextFile(myMainPath & myLocalFilename, EneStr)
                    myClientsListDownloaded = True
                    RaiseEvent Clients_List_Downloaded(True)
                    ' The connection flag is set only after the event is raised, so handlers that
                    ' read prInternetConnction during the event still see the earlier value.
                    myInternetConnction = True
                Else
                    RaiseEvent Clients_List_Downloaded(False)
                End If
            End If


        Catch ex As Exception
            myClientsListDownloaded = False
            myInternetConnction = False
            RaiseEvent Clients_List_Downloaded(False)

        End Try
        ' Stopping the timer after every outcome keeps the timeout from firing on a request that
        ' has already finished.
        Timer1.Enabled = False
    End Sub


    ''' <summary>
    ''' Decrypts the text, parses it into dtClientList, checks it, renumbers its IDs and sorts the
    ''' view. Stage records the step reached, so the error box shows where it failed.
    ''' </summary>
    Private Function UpdateDataTable(ByVal EneStr As String) As Boolean
        Dim Stage As Integer = 0
        Try

            ' ********************************************************************************
            ' decrypt EneString
            ' ******************************************************************************** 

            If EneStr.Trim = "" Then Return False

            ' This uses whatever myKey holds when called, so prKey must be set before
            ' prLocalFilename or a download.
            Dim txt As String = ENECRYPTION(EneStr, myKey, True)


            ' ********************************************************************************
            ' convert the txt string to dataTable
            ' ******************************************************************************** 
            Stage = 1
            dtClientList = ConvertStringToDataTable_WithoutTab(txt)

            ' ********************************************************************************
            ' update the dataTable 
            ' ******************************************************************************** 
            Dim Status(2) As Boolean
            Status(0) = dtClientList.Columns.Contains("client_ID")
            Status(1) = dtClientList.Columns.Contains("client_serial_code")
            Status(2) = dtClientList.Rows.Count >= 1

            ' Any of these makes the list unusable: a missing client_ID column, a missing
            ' client_serial_code column, or zero rows.
            If Status(0) = False Or Status(1) = False Or Status(2) = False Then
                Return False
            End If


            Stage = 2
            dvClientList = dtClientList.DefaultView
            Dim cl_ID As Int16
            Stage = 3
            For Cnt As Int16 = 0 To dvClientList.Count - 1
                ' Val reads only the leading number, so "12x" gives 12 and text with no number
                ' gives 0. The result goes into an Int16, so an ID above 32767 throws and the
                ' function returns False.
                cl_ID = Val(dvClientList(Cnt)("client_ID"))
                ' update client_ID with new format
                dvClientList(Cnt)("client_ID") = Id_Format_INT(cl_ID)
                ' update local_ID with the row index
                dvClientList(Cnt)("local_ID") = Id_Format_INT(Cnt)

            Next Cnt

            Stage = 4

            ' The view must stay sorted on the serial code, because GetClientStatus searches it
            ' with Find on that key.
            dvClientList.Sort = "client_serial_code ASC"

            Return True

        Catch ex As Exception
            MsgBox("UpdateDataTable stage=" & Stage.ToString & vbCrLf &
                    ex.Message & vbCrLf &
                   EneStr.Length.ToString)


            myClientsListDownloaded = False
            Return False
        End Try

    End Function

    Public Property prWeb_Address() As String
        Get
            Return myWebAddress
        End Get
        Set(ByVal value As String)
            myWebAddress = value
        End Set
    End Property

    Public Property prLocalFilename() As String
        Get
            Return myLocalFilename
        End Get
        Set(ByVal value As String)
            myLocalFilename = value
            ' Setting the file name reloads the list immediately. If decryption or validation
            ' fails, both table and view become Nothing, and GetClientStatus then returns
            ' "Status_No_File".
            Dim EneStr As String = ReadLocalFile(myLocalFilename)

            If UpdateDataTable(EneStr) = False Then
                dtClientList = Nothing
                dvClientList = Nothing
            End If
        End Set
    End Property

    Public Property prMainPath() As String
        Get
            Return myMainPath
        End Get
        Set(ByVal value As String)
            myMainPath = value
        End Set
    End Property

    Public Property prKey() As Integer()
        Get
            Return myKey
        End Get
        Set(ByVal value As Integer())
            myKey = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up a serial code in the sorted view and fills the ByRef outputs. It raises
    ''' client_status_received with the same values and returns the status text. If the code is
    ''' blank, the lookup is skipped, but the event is still raised with "Status_Unregistered".
    ''' </summary>
    Public Function GetClientStatus(ByVal ClientCode As String, ByRef Details As String, ByRef File_Expiration_date As Date, ByRef Client_Expiration_date As Date, ByRef Client_ID As String, Optional ByRef EnableDryContact As Boolean = False) As String

        ' ClientCode: client serial code
        ' Details: status and client details
        ' file_Expiration_date : online file expire date
        ' Client_Expiration_date : client expire date
        '************************************************************************************************************
        Try
            Dim StatusInt As Int32 = 0

            Dim StatusStr As String = "Status_Unregistered"
            Dim Status As String = ""
            Details = ""

            If dvClientList Is Nothing Then
                Return "Status_No_File"
            Else
                If ClientCode.Trim <> "" Then


                    ' Find needs the sort key to match the searched column, so the sort is set
                    ' again here rather than relying on UpdateDataTable.
                    dvClientList.Sort = "client_serial_code"
                    Dim ind As Int32 = dvClientList.Find(ClientCode.Trim)


                    ' The table name is read as a day-month-year date and used as the file's
                    ' expiry, even when the code is not found.
                    File_Expiration_date = ConvertStrToDate(dtClientList.TableName, "dmy")

                    If ind >= 0 Then

                        Status = dvClientList(ind)("status")
                        ' A row counts only when its status's numeric value is above 0. A found
                        ' row with value 0 still returns "Status_Unregistered", with Details empty
                        ' and the other outputs unchanged.
                        If GetNumericValue(Status) > StatusInt Then
                            StatusInt = GetNumericValue(Status)
                            StatusStr = Status

                            Client_Expiration_date = ConvertStrToDate(dvClientList(ind)("expiration_date").ToString, "dmy")

                            Dim EnableDry As String = dvClientList(ind)("EnableDryContact").ToString
                            ' An empty cell becomes "False". Any text that CBool cannot convert
                            ' falls to the catch and also gives False.
                            If EnableDry = "" Then
                                EnableDry = "False"
                            End If
                            Try
                                EnableDryContact = CBool(EnableDry)
                            Catch ex As Exception
                                EnableDryContact = False
                            End Try

                            Client_ID = dvClientList(ind)("client_ID").ToString

                            ' Details is built as the status line followed by city, name, ID and
                            ' installer, each ending with a line break.
                            Details = Details & "Status: " & Status & vbCrLf
                            Details += dvClientList(ind)("client_city") + vbCrLf
                            Details += dvClientList(ind)("client_name") + vbCrLf
                            Details += dvClientList(ind)("client_ID") + vbCrLf
                            Details += dvClientList(ind)("Installer_Name") + vbCrLf

                        End If
                    End If
                End If
                RaiseEvent client_status_received(StatusStr, Details, File_Expiration_date, Client_Expiration_date, Client_ID, EnableDryContact)
                Return StatusStr
            End If
        Catch ex As Exception
            ' Any failure during lookup is shown to the user and reported as unregistered, and no
            ' event is raised.
            MsgBox(ex.Message, , "GetClientStatus")
            Return "Status_Unregistered"
        End Try
    End Function


End Class
