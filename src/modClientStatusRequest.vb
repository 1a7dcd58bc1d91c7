Option Strict Off
Option Explicit On

Imports System.Net
Imports cls_Check_Client_Status.modVariables


Public Module modClientStatusRequest
    ''' <summary>
    ''' Column names that AddColumnsToClientsTable creates, in this order, each as a String column
    ''' with "" as its default; a name already present in the table is skipped.
    ''' </summary>
    Dim allColumns() As String = New String() {"Contact_Name", "Phone_Num", "client_city", "client_name", "client_serial_code", "client_Email", "Comments", _
           "client_ID", "Installer_Name", "local_ID", "status", "installation_date_ymd", "expiration_date_ymd", "expiration_date", "Service_Right_ymd", "Service_Right", "EnableDryContact"}

    ''' <summary>
    ''' Writes dtClientList as one text block: the table name plus SepTableName, a header of column
    ''' names joined by sTab, then one line per row, each ended by sNewLine. Empty cells become "^^"
    ''' and CRLF inside a cell becomes "$$", so ConvertStringToDataTable_WithoutTab can split the
    ''' text back into the same cells. The last sNewLine leaves an empty trailing piece, which the
    ''' reader drops through its cell-count check.
    ''' </summary>
    Public Sub SaveClientListTable(ByVal filename As String)
        Dim txt As String = dtClientList.TableName & SepTableName
        Dim Cells As New List(Of String)
        For Each Col As DataColumn In dtClientList.Columns
            Cells.Add(Col.ColumnName)
        Next
        txt &= String.Join(sTab, Cells) & sNewLine
        For Each Row As DataRow In dtClientList.Select()
            Cells.Clear()
            For Each Item As Object In Row.ItemArray
                If Item.ToString = "" Then Cells.Add("^^") Else Cells.Add(Item.ToString.Replace(vbCrLf, "$$"))
            Next
            txt &= String.Join(sTab, Cells) & sNewLine
        Next
        ' Inv False adds the key to each character, so reading the file back needs ENECRYPTION
        ' with the same key and Inv True.
        Call SaveUnicodeTextFile(filename, ENECRYPTION(txt, myKey, False))
    End Sub


    Public Function CreateNewTable(ByVal NewName As String) As DataTable
        Dim DT1 As New DataTable
        With DT1
            .TableName = NewName
        End With
        ' Add all columns
        AddColumnsToClientsTable(DT1)
        Return DT1
    End Function

    ''' <summary>
    ''' An existing column is left as it is, including its type, and its values are not reset. The
    ''' Int16 counter limits the default-fill loop to 32767 rows; more rows overflow it.
    ''' </summary>
    Friend Sub AddColumnToTable(ByRef Dt As DataTable, ByVal NewColumnName As String, ByVal NewType As Type, ByVal DefaultValue As Object)
        'Type like: GetType(String)
        If Not Dt.Columns.Contains(NewColumnName) Then
            Dt.Columns.Add(NewColumnName, NewType)
            For i As Int16 = 0 To Dt.Rows.Count - 1
                ' Put default values 
                Dt.Rows(i).Item(NewColumnName) = DefaultValue
            Next
        End If
    End Sub

    Public Sub AddColumnsToClientsTable(ByRef DT As DataTable)
        For k As Int16 = 0 To allColumns.Length - 1
            AddColumnToTable(DT, allColumns(k), GetType(String), "")
        Next
    End Sub

    ''' <summary>
    ''' Two-digit years are offset by 2000. For example, "25-12-24" with "dmy" gives 25 Dec 2024,
    ''' and "24-12-25" with "ymd" gives the same date. A missing part, a non-numeric part or an
    ''' invalid date returns 9 Sep 2999.
    ''' </summary>
    Friend Function ConvertStrToDate(ByVal str As String, Optional ByVal Order As String = "dmy") As Date
        Try
            Dim Dt() As String = str.Split("-")
            Select Case Order
                Case "ymd"
                    Return New Date(2000 + CInt(Dt(0)), CInt(Dt(1)), CInt(Dt(2)))
                Case Else
                    Return New Date(2000 + CInt(Dt(2)), CInt(Dt(1)), CInt(Dt(0)))

            End Select

        Catch ex As Exception
            Return New Date(2999, 9, 9)
        End Try
    End Function
    ''' <summary>
    ''' "ymd" zero-pads each part, so 5 Mar 2024 becomes "24-03-05", which sorts correctly as text.
    ''' "dmy" does not pad, giving "5-3-24". Both forms read back through ConvertStrToDate for years
    ''' 2000 to 2099.
    ''' </summary>
    Friend Function ConvertDateToStr(ByVal selDate As Date, Optional ByVal Order As String = "dmy") As String
        Select Case Order
            Case "ymd"
                Return Format(selDate.Year - 2000, "00") & "-" & _
                            Format(selDate.Month, "00") & "-" & _
                            Format(selDate.Day, "00")

            Case Else
                Return selDate.Day.ToString & "-" & selDate.Month.ToString & "-" & (selDate.Year - 2000).ToString
        End Select
    End Function

    ''' <summary>
    ''' Resets a row view to blank client fields. The installation date is today, and the expiration
    ''' and service dates are one year from now, with expiration written in both the "dmy" and "ymd"
    ''' forms. The two flags are stored as the text "True" because every client column is a String
    ''' column.
    ''' </summary>
    Public Sub SetDefaultEvent(ByRef EventRowView As DataRowView)
        With EventRowView
            'Clear all 
            .Item("Contact_Name") = ""
            .Item("Phone_Num") = ""
            .Item("client_city") = ""
            .Item("client_name") = ""
            .Item("client_serial_code") = ""
            .Item("client_Email") = ""
            .Item("Comments") = ""
            .Item("client_ID") = ""
            .Item("Installer_Name") = ""
            .Item("local_ID") = ""
            .Item("status") = ""
            .Item("expiration_date") = ConvertDateToStr(Now.AddYears(1), "dmy")
            .Item("installation_date_ymd") = ConvertDateToStr(Now, "ymd")
            .Item("expiration_date_ymd") = ConvertDateToStr(Now.AddYears(1), "ymd")

            .Item("Service_Right_ymd") = ConvertDateToStr(Now.AddYears(1), "ymd")

            .Item("Service_Right") = "True"
            .Item("EnableDryContact") = "True"
        End With

    End Sub
    ''' <summary>
    ''' Scans dvClientList, so only rows visible under the view's current filter count. Val turns
    ''' non-numeric text into 0, an empty view returns -1, and values above 32767 overflow the Int16
    ''' result.
    ''' </summary>
    Public Function MaxID(ByVal ColName As String) As Int16
        MaxID = -1
        Dim currid As Int16
        For i As Int16 = 0 To dvClientList.Count - 1
            currid = Val(dvClientList(i).Item(ColName).ToString)
            If currid > MaxID Then MaxID = currid
        Next
    End Function
    ''' <summary>
    ''' Pads to six digits, for example 42 gives "000042".
    ''' </summary>
    Public Function Id_Format_INT(ByVal id As Single) As String
        Id_Format_INT = Format(id, "000000")

    End Function

    ''' <summary>
    ''' FileMode.Create truncates any existing file, and WriteLine adds a line break after the text.
    ''' On failure, the user is asked to retry (the GoTo repeats the whole attempt) only when
    ''' ShowMsgBox is True; otherwise the error is dropped and nothing is written.
    ''' </summary>
    Friend Sub SaveUnicodeTextFile(ByVal FileName As String, ByVal Str As String)
TryAgain:
        Try
            Dim strm1 As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
            Dim swrite As New IO.StreamWriter(strm1)
            swrite.WriteLine(Str)
            swrite.Close()
            strm1.Close()
            swrite = Nothing
            strm1 = Nothing

        Catch ex As Exception
            If ShowMsgBox Then
                If MsgBox(ex.Message & vbCrLf & "SaveUnicodeTextFile" & vbCrLf & FileName & vbCrLf & "Try again?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then GoTo TryAgain
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Any failure returns "", so callers cannot tell a failed request from an empty response.
    ''' </summary>
    Public Function GetTextFromUrl(ByVal URL As String) As String

        Try
            Dim request As Net.WebRequest = Net.WebRequest.Create(URL)

            Using response As Net.WebResponse = request.GetResponse
                Return New IO.StreamReader(response.GetResponseStream).ReadToEnd()
            End Using

        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Parses the text format written by SaveClientListTable, after decryption. The table name is
    ''' taken only when exactly one SepTableName marker is present; otherwise the whole text is
    ''' treated as header plus rows. Returns Nothing for empty input.
    ''' </summary>
    Friend Function ConvertStringToDataTable_WithoutTab(ByVal AllText As String) As DataTable

        ' All text may contain many Cells in each row and several rows
        Dim i As Int16
        Dim j As Int16
        If AllText.ToString = "" Then Return Nothing
        Dim DataTable As New DataTable
        Dim myTableName() As String = Split(AllText, SepTableName)
        If myTableName.Length = 2 Then
            DataTable.TableName = myTableName(0)
            AllText = myTableName(1)
        End If
        Dim Rows() As String = Split(AllText, sNewLine)
        If Rows.Length = 0 Then Return Nothing

        Dim Cell() As String

        'Create DataTable Columns
        Cell = Split(Rows(0), sTab)
        For i = 0 To UBound(Cell)
            If i > 0 Then
                ' Only a name equal to the one just before it gets "A" appended, which avoids a
                ' duplicate-column error for adjacent repeats only.
                If Cell(i) = Cell(i - 1) Then Cell(i) &= "A"
            End If
            DataTable.Columns.Add(Cell(i), GetType(String))
        Next i

        Dim RowCell() As String
        Dim MyRow As DataRow
        For i = 1 To UBound(Rows)
            RowCell = Split(Rows(i), sTab)
            ' Parsing stops at the first row with fewer cells than the header, which includes the
            ' empty piece after the final sNewLine. Extra cells beyond the header are ignored.
            If UBound(RowCell) < UBound(Cell) Then Exit For
            MyRow = DataTable.NewRow
            For j = 0 To Cell.Length - 1
                If RowCell(j) = "^^" Then RowCell(j) = "" ' after converting to string ^^ is empty string
                RowCell(j) = RowCell(j).Replace("$$", vbCrLf) ' $$ is vbcrlf
                MyRow.Item(j) = RowCell(j)
            Next j
            DataTable.Rows.Add(MyRow)
        Next i

        'this Conversion is added to automatic convert string values to Boolean when it is possible
        Dim buf As New DataTable
        Dim isBoolean As Boolean
        For j = 0 To DataTable.Columns.Count - 1
            buf.Columns.Add(DataTable.Columns(j).ColumnName) ' Cause error in same column names
            isBoolean = True
            For I = 0 To DataTable.Rows.Count - 1
                With DataTable.Rows(I)
                    isBoolean = isBoolean And (.Item(j).ToString.ToLower = "true" Or .Item(j).ToString.ToLower = "false")
                End With
            Next
            If isBoolean And DataTable.Rows.Count > 0 Then
                buf.Columns(j).DataType = GetType(Boolean)
            Else
                buf.Columns(j).DataType = GetType(String)
            End If
        Next
        For I = 0 To DataTable.Rows.Count - 1
            buf.Rows.Add()
        Next
        For j = 0 To DataTable.Columns.Count - 1
            For I = 0 To DataTable.Rows.Count - 1
                With DataTable.Rows(I)
                    buf.Rows(I).Item(j) = .Item(j).ToString
                End With
            Next

        Next
        buf.TableName = DataTable.TableName

        Return buf
    End Function
    ''' <summary>
    ''' OpenOrCreate creates an empty file when none exists, so a missing file reads as "". After an
    ''' error the read is retried only while ShowMsgBox is True and the user answers Yes; otherwise
    ''' "" is returned.
    ''' </summary>
    Private Function OpenUnicodeTextFile(ByVal FileName As String) As String
        Dim Str As String = ""
        Dim strm1 As IO.FileStream

        Do
            Try
                strm1 = New IO.FileStream(FileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
                Dim sread As New IO.StreamReader(strm1)
                Str = sread.ReadToEnd
                strm1.Close()
                sread.Close()
                sread = Nothing
                strm1 = Nothing
                Exit Do

            Catch ex As Exception
                If ShowMsgBox Then
                    If MsgBox(ex.Message & vbCrLf & FileName & vbCrLf & "Try again?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            End Try
        Loop

        Return Str
    End Function
    ''' <summary>
    ''' When the file is missing, both shared client objects are cleared to Nothing. The message box
    ''' shows here whatever ShowMsgBox holds.
    ''' </summary>
    Friend Function ReadLocalFile(ByVal LocalFilename As String) As String
        Dim filename As String
        filename = myMainPath & LocalFilename
        If My.Computer.FileSystem.FileExists(filename) Then
            Return OpenUnicodeTextFile(filename)
        Else
            MsgBox(LocalFilename & vbCrLf & "File not found")
            dtClientList = Nothing
            dvClientList = Nothing
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Shifts each character code below 32000 by the next key element, cycling through the key;
    ''' codes from 32000 up pass unchanged. For example, key {3,5} turns "AB" into "DG", and Inv
    ''' True shifts back by subtraction. Output is gathered in chunks of 257 characters. On any
    ''' exception, such as an empty key or an out-of-range code, only the chunks already moved to FD
    ''' are returned.
    ''' </summary>
    Public Function ENECRYPTION(ByVal str As String, ByVal Key() As Integer, ByVal Inv As Boolean) As String

        Dim Ch, ChKey As Integer
        ChKey = -1

        Dim FD As String = ""
        Dim buf As String = ""
        Try
            For i As Integer = 0 To str.Length - 1
                ChKey += 1
                If ChKey > Key.Length - 1 Then ChKey = 0
                Ch = AscW(str(i))
                If Ch < 32000 Then
                    If Inv Then
                        Ch -= Key(ChKey)
                    Else
                        Ch += Key(ChKey)
                    End If
                End If
                buf &= ChrW(Ch)
                If buf.Length > 256 Then
                    FD &= buf
                    buf = ""
                End If
            Next
            FD &= buf
        Catch ex As Exception
        End Try
        Return FD
    End Function
    ''' <summary>
    ''' Ranks a status for comparison: Status_Forever gives 10, Time_Limited gives 9, and any other
    ''' value, including Nothing, gives 8. The result is an Object because the function has no As
    ''' clause.
    ''' </summary>
    Friend Function GetNumericValue(ByVal Status As String)
        Select Case Status
            Case Status_Forever
                Return 10
            Case Status_Time_Limited
                Return 9
            Case Else
                Return 8
        End Select


    End Function
    ''' <summary>
    ''' CInt rounds to the nearest day, with halves going to the even number, so 1.5 days of ticks
    ''' gives 2.
    ''' </summary>
    Public Function TicksToDays(ByVal Ticks As Long) As Integer
        Return CInt(Ticks / TimeSpan.TicksPerSecond / 24 / 3600)
    End Function
    Public Function TicksToSeconds(ByVal Ticks As Long) As Long
        Return CLng(Ticks / TimeSpan.TicksPerSecond)
    End Function
    ''' <summary>
    ''' CLng rounds instead of truncating, so 90 seconds of ticks gives 2 minutes.
    ''' </summary>
    Public Function TicksToMintues(ByVal Ticks As Long) As Long
        Return CLng(Ticks / TimeSpan.TicksPerSecond / 60)
    End Function

End Module
