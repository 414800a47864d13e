''' <summary>
''' The trial period and the registration check.
''' </summary>
Public Module modReg
    Private Const TRIAL_DAYS As Integer = 30
    Private Const APP_SECRET_ID As String = "PwdSaver-PPC-7Q4M"
    Private Const DATE_FORMAT As String = "yyyy-MM-dd"

    ''' <summary>
    ''' Stores the name, e-mail and code only when the code is right for them.
    ''' </summary>
    Public Function RegMeNow(ByVal Code As String, ByVal Name As String, ByVal Mail As String) As Boolean
        If Not KeyOK(Code, Name, Mail) Then Return False
        g_cSettings("RegName", Nothing).Value = Name
        g_cSettings("RegMail", Nothing).Value = Mail
        g_cSettings("RegCode", Nothing).Value = Code
        g_cSettings.Save()
        Return True
    End Function

    Public Function IsRegistered() As Boolean
        Return KeyOK(CStr(g_cSettings("RegCode", Nothing).Value), CStr(g_cSettings("RegName", Nothing).Value), CStr(g_cSettings("RegMail", Nothing).Value))
    End Function

    ''' <summary>
    ''' True while registered, or within TRIAL_DAYS of the first start.
    ''' </summary>
    Public Function AccessGranted() As Boolean
        If IsRegistered() Then Return True
        Dim Start As Date
        With g_cSettings("TrialStart", Nothing)
            If .Value Is Nothing Then
                .Value = Today.ToString(DATE_FORMAT, Globalization.CultureInfo.InvariantCulture)
                g_cSettings.Save()
            End If
            If Not Date.TryParseExact(CStr(.Value), DATE_FORMAT, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Start) Then Return False
        End With
        Dim Days As Double = (Today - Start).TotalDays
        Return Days >= 0 And Days < TRIAL_DAYS
    End Function

    Private Function KeyOK(ByVal Code As String, ByVal Name As String, ByVal Mail As String) As Boolean
        Dim KeyGen As New cKeyGen
        KeyGen.AppSecredID = APP_SECRET_ID
        Return KeyGen.IsKeyOK(Code, Mail, Name)
    End Function
End Module
