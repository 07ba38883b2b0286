''' <summary>
''' Holds one discovered system's details as public fields, with a status enum; BrowseAck passes an
''' array of these, and Form1 reads m_strName and m_strSerNumber for list labels and m_strIP to
''' connect.
''' </summary>
Public Class SIS

    Public m_strName As String
    Public m_strIP As String
    Public m_strMAC As String
    Public m_strMask As String
    Public m_strApplication As String
    Public m_strHardware As String
    Public m_strSerNumber As String
    Public m_SISStatus As SISStatusConst
    Public m_strAccess As String
    Public m_Capabilities As Integer
    Public m_strType As String
    Public m_crashLog As String
    Public m_initTime As Long
    Public m_nextPack As Integer

    Public Enum SISStatusConst
        Normal = 0
        Diagnostics = 1
        Crashing = -1
    End Enum

End Class
