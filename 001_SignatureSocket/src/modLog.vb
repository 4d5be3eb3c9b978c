Imports System.IO

Module modLog

    Private ReadOnly m_objLock As New Object

    ''' <summary>
    ''' Appends sLine, which the caller has already stamped with the time, to SignatureSocket.log in
    ''' the program's folder. The lock keeps lines written from the listener threads whole.
    ''' </summary>
    Public Sub WriteLog(ByVal sLine As String)
        SyncLock m_objLock
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SignatureSocket.log"), sLine & Environment.NewLine)
        End SyncLock
    End Sub

End Module
