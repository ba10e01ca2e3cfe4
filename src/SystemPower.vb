Public Class SystemPower
    ''' <summary>
    ''' Field order, byte sizes and the Reserved padding must match the native
    ''' SYSTEM_POWER_STATUS_EX so the call fills each field correctly.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS_EX
        Dim ACLineStatus As Byte
        Dim BatteryFlag As Byte
        Dim BatteryLifePercent As Byte
        Dim Reserved1 As Byte
        Dim BatteryLifeTime As Integer
        Dim BatteryFullLifeTime As Integer
        Dim Reserved2 As Byte
        Dim BackupBatteryFlag As Byte
        Dim BackupBatteryLifePercent As Byte
        Dim Reserved3 As Byte
        Dim BackupBatteryLifeTime As Integer
        Dim BackupBatteryFullLifeTime As Integer
    End Structure

    Public Enum ACLineStatusEnum As Byte
        Offline = &H0
        Online = &H1
        UnknowStatus = &HFF
    End Enum

    ''' <summary>
    ''' The first four values are single bits, so a reading may combine them: High plus Charging
    ''' gives 9, which is not a named member.
    ''' </summary>
    Public Enum BatteryFlagEnum As Byte
        High = &H1
        Low = &H2
        Critical = &H4
        Charging = &H8
        NoSystemBattery = &H80
        UnknowStatus = &HFF
    End Enum

    Private Declare Function GetSystemPowerStatusEx Lib "coredll.dll" (ByRef pstatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As Boolean

    ''' <summary>
    ''' Properties return this cached snapshot; until Read succeeds every field is 0, which
    ''' ACLineStatus reports as Offline.
    ''' </summary>
    Private Shared _BatteryInfo As SYSTEM_POWER_STATUS_EX
    Private Shared _TicksInfos As Long = 0

    ''' <summary>
    ''' Statut de la battery du module
    ''' </summary>
    Public Shared ReadOnly Property ACLineStatus() As ACLineStatusEnum
        Get
            Return CType(_BatteryInfo.ACLineStatus, ACLineStatusEnum)
        End Get
    End Property

    ''' <summary>
    ''' Statut du niveau de la batterie
    ''' </summary>
    Public Shared ReadOnly Property BatteryFlag() As BatteryFlagEnum
        Get
            Return CType(_BatteryInfo.BatteryFlag, BatteryFlagEnum)
        End Get
    End Property

    ''' <summary>
    ''' Niveau de charge en pourcentage de la batterie
    ''' </summary>
    Public Shared ReadOnly Property BatteryLifePercent() As Byte
        Get
            Return _BatteryInfo.BatteryLifePercent
        End Get
    End Property

    ''' <summary>
    ''' Statut de la batterie de réserve
    ''' </summary>
    Public Shared ReadOnly Property BackupBatteryFlag() As BatteryFlagEnum
        Get
            Return CType(_BatteryInfo.BackupBatteryFlag, BatteryFlagEnum)
        End Get
    End Property

    ''' <summary>
    ''' Niveau de la batterie de réserve en pourcentage
    ''' </summary>
    Public Shared ReadOnly Property BackupBatteryLifePercent() As Byte
        Get
            Return _BatteryInfo.BackupBatteryLifePercent
        End Get
    End Property

    ''' <summary>
    ''' Time de la derniere lecture de l'etat du module
    ''' </summary>
    Public Shared ReadOnly Property Ticks() As Long
        Get
            Return _TicksInfos
        End Get
    End Property

    ''' <summary>
    ''' Lire les infos de la batterie
    ''' </summary>
    Public Shared Function Read() As Boolean
        If GetSystemPowerStatusEx(_BatteryInfo, True) Then
            ' Ticks stays 0 until the first successful read; a failed read keeps the previous
            ' snapshot and time.
            _TicksInfos = Now.Ticks
            Return True
        End If
        Return False
    End Function

End Class
