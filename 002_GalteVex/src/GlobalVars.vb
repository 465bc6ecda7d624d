''' <summary>
''' State shared by the forms and the capture and connection loops. The connection flags are
''' Integers (0/1) so they can be read with Volatile.Read and set with Interlocked.
''' </summary>
Module GlobalVars
    ''' <summary>1 while a remote-controlling PC is connected to this one.</summary>
    Public isReceiverConnected As Integer
    ''' <summary>1 while the PC shown in this window (the one being controlled) is connected.</summary>
    Public isSenderConnected As Integer
    ''' <summary>True while the secure (Winlogon) desktop is the input desktop.</summary>
    Public IsWinLogonActive As Boolean
    ''' <summary>Index into Screen.AllScreens of the screen that is shared.</summary>
    Public selectedScreenIndex As Integer
    ''' <summary>True when the app runs as the Windows service rather than as a user's program.</summary>
    Public startedAsService As Boolean
End Module
