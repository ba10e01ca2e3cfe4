Option Strict On

''' <summary>
''' Notification d'un programme
''' </summary>
Public Class Notify
    ''' <summary>
    ''' Field order must match the native SYSTEMTIME; wDayOfWeek and wMilliseconds stay zero when a
    ''' date is converted.
    ''' </summary>
    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Private Const NOTIFICATION_EVENT_NONE As Integer = &H0
    Private Const NOTIFICATION_EVENT_TIME_CHANGE As Integer = &H1
    Private Const NOTIFICATION_EVENT_SYNC_END As Integer = &H2
    Private Const NOTIFICATION_EVENT_WAKEUP As Integer = &HB


    Private Declare Function CeRunAppAtTime Lib "coredll" (ByVal AppName As String, ByRef s As SYSTEMTIME) As Boolean
    Private Declare Function CeRunAppAtTimeCancel Lib "coredll" Alias "CeRunAppAtTime" (ByVal AppName As String, ByVal s As IntPtr) As Boolean

    Private Declare Function CeRunAppAtEvent Lib "coredll" (ByVal AppName As String, ByVal lWhichEvent As Integer) As Boolean

    ' Return True if success, else false
    ''' <summary>
    ''' Exécute une application à une date précise
    ''' </summary>
    ''' <param name="wApplication">Chemin complet de l'application à exécuter</param>
    ''' <param name="wDateTime">Date et heure d'exécution</param>
    ''' <returns>True si succès, False si erreur</returns>
    Public Shared Function RunAppAtTime(ByVal wApplication As String, ByVal wDateTime As Date) As Boolean
        ' An empty path returns False without calling the system.
        If wApplication = "" Then
            Return False
        End If
        ' Date.MinValue is the marker for passing a null SYSTEMTIME, which cancels the request.
        If wDateTime = Date.MinValue Then
            Return CeRunAppAtTimeCancel(wApplication, IntPtr.Zero)
        Else
            Dim st As New SYSTEMTIME
            ' Every date part fits in a Short, since years stop at 9999.
            st.wYear = CType(wDateTime.Year, Short)
            st.wMonth = CType(wDateTime.Month, Short)
            st.wDay = CType(wDateTime.Day, Short)
            st.wHour = CType(wDateTime.Hour, Short)
            st.wMinute = CType(wDateTime.Minute, Short)
            st.wSecond = CType(wDateTime.Second, Short)
            Return CeRunAppAtTime(wApplication, st)
        End If
    End Function

    ''' <summary>
    ''' Exécute une application à un Event précis
    ''' </summary>
    ''' <param name="wApplication">Chemin complet de l'application à exécuter</param>
    ''' <param name="wEvent">Event à traiter</param>
    ''' <returns>True si succès, False si erreur</returns>
    Public Shared Function RunAppAtEvent(ByVal wApplication As String, ByVal wEvent As NotifyEventsEnum) As Boolean
        If wApplication = "" Then
            Return False
        End If
        ' The enum value reaches the native call unchanged, so its members must keep the
        ' NOTIFICATION_EVENT_* codes.
        Return CeRunAppAtEvent(wApplication, wEvent)
    End Function

    ''' <summary>
    ''' Liste des evenements
    ''' </summary>
    Enum NotifyEventsEnum
        None = NOTIFICATION_EVENT_NONE
        TimeChange = NOTIFICATION_EVENT_TIME_CHANGE
        SyncEnd = NOTIFICATION_EVENT_SYNC_END
        WakeUp = NOTIFICATION_EVENT_WAKEUP
    End Enum
End Class
