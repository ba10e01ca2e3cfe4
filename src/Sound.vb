Public Class Sound
    Dim _SoundFile As String
    Dim _SoundBytes() As Byte
    ''' <summary>
    ''' Native playback goes on reading the buffer of an asynchronous sound after PlaySound returns,
    ''' so that buffer stays pinned until the next asynchronous sound replaces it.
    ''' </summary>
    Private Shared _PlayingBytes As System.Runtime.InteropServices.GCHandle
    Private Declare Function WCE_PlaySound Lib "coredll.dll" Alias "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As PlaySoundFlags) As Integer
    Private Declare Function WCE_PlaySoundBytes Lib "coredll.dll" Alias "PlaySound" (ByVal szSound() As Byte, ByVal hMod As IntPtr, ByVal flags As PlaySoundFlags) As Integer

    ''' <summary>
    '''Enumeration of the different modes for the PlaySound API
    ''' </summary>
    Private Enum PlaySoundFlags
        SND_SYNC = &H0
        SND_ASYNC = &H1
        SND_NODEFAULT = &H2
        SND_MEMORY = &H4
        SND_LOOP = &H8
        SND_NOSTOP = &H10
        SND_NOWAIT = &H2000
        SND_ALIAS = &H10000
        SND_ALIAS_ID = &H110000
        SND_FILENAME = &H20000
        SND_RESOURCE = &H40004
    End Enum

    ''' <summary>
    ''' Enumeration pour le reglage de volume
    ''' </summary>
    Enum SoundVolumeEnum
        Silence = 0
        Bas = 1
        MoyenBas = 2
        Moyen = 3
        MoyenHaut = 4
        Haut = 5
    End Enum

    Private Declare Function waveOutGetVolume Lib "coredll" (ByVal hwo As Integer, ByRef pdwVolume As Integer) As Integer
    Private Declare Function waveOutSetVolume Lib "coredll" (ByVal hwo As Integer, ByVal pdwVolume As Integer) As Integer

    Public Sub New(ByVal wSoundFile As String)
        _SoundFile = wSoundFile
    End Sub
    Public Sub New(ByVal wSoundStream As IO.Stream)
        ' ReDim takes an upper bound, so the array holds Length + 1 bytes and the last one stays
        ' 0. Reading starts at the stream's current position.
        ReDim _SoundBytes(CInt(wSoundStream.Length))
        wSoundStream.Read(_SoundBytes, 0, CInt(wSoundStream.Length))
    End Sub

    ''' <summary>
    ''' Jouer le sons sélectionné à la fabrication de l'objet
    ''' </summary>
    ''' <param name="wAsync">Synchrone ou asynchrone, défaut: True = asynchrone</param>
    Public Sub Play(Optional ByVal wAsync As Boolean = True)
        ' A file path, when given, wins over the byte buffer; a Sound built from a stream has no
        ' path.
        If _SoundFile IsNot Nothing Then
            If wAsync Then
                WCE_PlaySound(_SoundFile, IntPtr.Zero, PlaySoundFlags.SND_FILENAME Or PlaySoundFlags.SND_ASYNC)
            Else
                WCE_PlaySound(_SoundFile, IntPtr.Zero, PlaySoundFlags.SND_FILENAME)
            End If
        Else
            If wAsync Then
                Dim wPinned As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(_SoundBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
                WCE_PlaySoundBytes(_SoundBytes, IntPtr.Zero, PlaySoundFlags.SND_MEMORY Or PlaySoundFlags.SND_ASYNC)
                If _PlayingBytes.IsAllocated Then _PlayingBytes.Free()
                _PlayingBytes = wPinned
            Else
                WCE_PlaySoundBytes(_SoundBytes, IntPtr.Zero, PlaySoundFlags.SND_MEMORY)
            End If
        End If
    End Sub

    ''' <summary>
    ''' retourne le niveau du volume de lecture
    ''' </summary>
    Public Shared Function GetVolume() As SoundVolumeEnum
        Dim _Level As SoundVolumeEnum = SoundVolumeEnum.Silence
        Dim wVolume As Integer
        waveOutGetVolume(0, wVolume)
        ' Only the exact six levels written by SetVolume are recognized; any other setting reports
        ' Silence.
        Select Case wVolume
            Case &H0
                _Level = SoundVolumeEnum.Silence
            ' The low word is the left channel and the high word the right; both get &H3333,
            ' giving &H33333333, 20% of &HFFFF. Each further level adds another 20%.
            Case &H3333 + &H3333 * &H10000
                _Level = SoundVolumeEnum.Bas
            Case &H6666 + &H6666 * &H10000
                _Level = SoundVolumeEnum.MoyenBas
            ' VB reads these literals as negative Integers, which keep the same bits as the
            ' unsigned native volume.
            Case &H99999999
                _Level = SoundVolumeEnum.Moyen
            Case &HCCCCCCCC
                _Level = SoundVolumeEnum.MoyenHaut
            Case &HFFFFFFFF
                _Level = SoundVolumeEnum.Haut
        End Select
        Return _Level
    End Function

    ''' <summary>
    ''' ajuster le volume du son
    ''' </summary>
    ''' <param name="wVolume">Volume de lecture de l'enumération SoundVolumeEnum</param>
    Public Shared Sub SetVolume(ByVal wVolume As SoundVolumeEnum)
        Dim _ValueToSet As Integer
        Select Case wVolume
            Case SoundVolumeEnum.Silence
                _ValueToSet = &H0
            Case SoundVolumeEnum.Bas
                _ValueToSet = &H3333 + &H3333 * &H10000
            Case SoundVolumeEnum.MoyenBas
                _ValueToSet = &H6666 + &H6666 * &H10000
            Case SoundVolumeEnum.Moyen
                _ValueToSet = &H99999999
            Case SoundVolumeEnum.MoyenHaut
                _ValueToSet = &HCCCCCCCC
            Case SoundVolumeEnum.Haut
                _ValueToSet = &HFFFFFFFF
        End Select
        waveOutSetVolume(0, _ValueToSet)
    End Sub

    Public Shared Sub Beep()
        ' The resource name must match the embedded file exactly; if it is absent the stream is
        ' Nothing and the constructor fails. Each call rereads the resource and plays
        ' asynchronously; the stream is closed once the constructor has read it.
        Using wStream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("NorriNor.General.beep.wav")
            Dim snd As New Sound(wStream)
            snd.Play()
        End Using
    End Sub
End Class
