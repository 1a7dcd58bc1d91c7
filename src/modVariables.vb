''' <summary>
''' Shared state and constants for the client-list code. The marker strings separate cells, rows and
''' the table name in the text that SaveClientListTable writes and
''' ConvertStringToDataTable_WithoutTab parses, so changing one makes files saved earlier
''' unreadable, and cell text must not contain them. Column-name constants match the allColumns
''' list. myMainPath and myKey start unset and must be assigned before ReadLocalFile or saving.
''' dtClientList and its view dvClientList are read by the save, MaxID and reset code. ShowMsgBox
''' False makes file errors give up silently.
''' </summary>
Public Module modVariables
    Friend Const sTab As String = "~~"
    Friend Const sNewLine As String = ">>"

    Friend Const SepTableName As String = "<<Table Name>>"

    Public Const Status_Off As String = "Status_Off"
    Public Const Status_On As String = "Status_On"
    Public Const Status_Time_Limited As String = "Time_Limited"
    Public Const Status_Warning As String = "Status_Warning"
    Public Const Status_Forever As String = "Status_Forever"
    Public Const Status_Unregistered As String = "Status_Unregistered"
    Public Const Status_No_File As String = "Status_No_File"

    Public Const cn_Contact_Name As String = "Contact_Name"  '"Client"
    Public Const cn_Phone_Num As String = "Phone_Num"  '"Client"
    Public Const cn_client_city As String = "client_city"  '"Client"
    Public Const cn_client_name As String = "client_name"  '"Client"
    Public Const cn_client_Serial_Code As String = "client_serial_code"  '"client_Serial_Key"
    Public Const cn_client_Email As String = "client_Email"  'email
    Public Const cn_client_ID As String = "client_ID"
    Public Const cn_Installer_Name As String = "Installer_Name"  '"installer_name"
    Public Const cn_Comments As String = "Comments"  '"Comments"
    Public Const cn_local_ID As String = "local_ID"  '"Local_ID"

    Public Const cn_status As String = "status"  '"Status"

    Public Const cn_expiration_date As String = "expiration_date"  '"Expiration"
    Public Const cn_Service_Right As String = "Service_Right"  'Service_Right
    Public Const cn_installation_date_ymd As String = "installation_date_ymd"  '"installation_date"

    Public Const cn_expiration_date_ymd As String = "expiration_date_ymd"  '"Expiration"
    Public Const cn_Service_Right_ymd As String = "Service_Right_ymd"  'Service_Right
    Public Const cn_EnableDryContact As String = "EnableDryContact"


    Friend webClient As New Net.WebClient()

    Friend myWebAddress As String = "http://www.client-list-host.example/cl_lst.txt"
    Friend myLocalFilename As String = "cl_lst.ttt"
    'Encryption
    Friend myMainPath As String
    Friend myKey() As Integer

    Public dtClientList As DataTable
    Public dvClientList As DataView
    Public Sort_Column_Name As String = "local_ID"
    Public Cities_Filter As String = ""
    Public Const One_Minute As String = "One Minute"
    Public Const One_Hour As String = "One Hour"
    Public Const Three_Hours As String = "Three_Hours"
    Public Const One_Day As String = "One Day"
    Public Const One_Day_2 As String = "Two Days"
    Public Const One_Week As String = "One Week"
    Public Const One_Month As String = "One Month"
    Friend inv1 As Boolean
    Friend ShowMsgBox As Boolean = False

End Module
