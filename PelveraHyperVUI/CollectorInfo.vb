''' <summary>
''' Holds the settings of one task schedule as public fields: name, run-as account and password,
''' start and end dates, repeat values, schedule type, weeks and weekdays. The constructor calls
''' Reset_Renamed through InitializeDefaults, so each new instance starts with empty strings, zeros,
''' False flags and Nothing in the Object fields. Calling Reset_Renamed again later restores that
''' same state.
''' </summary>
Public Class CollectorInfo
    Public m_strTaskName As String
    Public m_varMonthsSel As Object
    Public m_strStartDate As Date
    Public m_blnEndDate As Boolean
    Public m_strEndDate As Date
    Public m_blnRepeat As Boolean
    Public m_varRepeatCnt As Object
    Public m_varRepeatDur As Object
    Public m_lRepeatFlag As Integer
    Public m_strPassword As String
    Public m_strRunAs As String
    Public m_strStartTime As String
    Public m_lScheduleType As Integer
    Public m_varvnInterval As Object
    Public m_varvmsMax As Object
    Public m_lRunWeek As Integer
    Public m_lWeekDays As Integer
    Public m_blnIsReCreated As Boolean
    Public m_strTaskParameters As String
    Public Sub Reset_Renamed()
        m_strTaskName = ""
        ' The Object fields go back to Nothing rather than a typed default, so readers must check
        ' for Nothing before converting them.
        m_varMonthsSel = Nothing
        m_strStartDate = Date.Now
        m_blnEndDate = False
        ' Date.Now is read separately for each date, so the end date can be a few ticks later than
        ' the start date.
        m_strEndDate = Date.Now
        m_blnRepeat = False
        m_varRepeatCnt = Nothing
        m_varRepeatDur = Nothing
        m_lRepeatFlag = 0
        m_strPassword = ""
        m_strRunAs = ""
        m_strStartTime = ""
        m_lScheduleType = 0
        m_varvnInterval = Nothing
        m_varvmsMax = Nothing
        m_lRunWeek = 0
        m_lWeekDays = 0
        m_blnIsReCreated = False
        m_strTaskParameters = ""
    End Sub
    Private Sub InitializeDefaults()
        Reset_Renamed()
    End Sub
    Public Sub New()
        InitializeDefaults()
    End Sub
End Class
