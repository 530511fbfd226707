' Replacement for the maker's tools library (TORTERIO.TORTERIOTools): messages to the command line,
' and a stand-in for the maker's licence service, which can't be had and always refuses.
Namespace TORTERIO.TORTERIOTools

    Public Class TORTERIOMessaging

        <Flags>
        Public Enum MsgTypes
            Automatic = 0
            Err = 1
            Warn = 2
            FatalError = 4
            ErrorsOnly = Err Or FatalError
            All = 255
        End Enum

        ''' <summary>
        ''' Writes the text, and the exception's message when given, to the active drawing's command line.
        ''' Every type of message is written; Sender is taken for the callers and not used.
        ''' </summary>
        Public Shared Sub MessageAdd2(ByVal MessageText As String, Optional ByVal Ex As Exception = Nothing, Optional ByVal MessageType As MsgTypes = MsgTypes.All, Optional ByVal ShowMsgBox As Boolean = False, Optional ByVal Sender As Object = Nothing)
            Dim msg As String = MessageText
            If Ex IsNot Nothing Then msg &= " " & Ex.Message
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(msg, True, ShowMsgBox, False)
        End Sub

    End Class

    ''' <summary>Stand-in for the maker's licence service: no licence can be had here, so it always refuses.</summary>
    Public Class TORTERIOLicence
        Public Shared Function IsActivated(ByVal RegAppName As String, ByVal RegAppID As String, ByVal Product As System.Reflection.Assembly) As Boolean
            Return False
        End Function
    End Class

End Namespace
