' Collects text chunks from a pipe and rebuilds them into messages that each end with a null
' character. A trailing piece without its terminator is kept in buffer until the next chunk
' arrives. Each complete message is split at a carriage return into a header and a body. When the
' receiver taken from the header equals RECV_VRS, the body is raised as onVrsData.
Namespace Messaging
Public Class MessageReceiver
    Inherits Pipe.PipeEndpoint

    Public Event onVrsData(ByVal message As String)

    ''' <summary>
    ''' The receiver text must match exactly, including the two trailing spaces.
    ''' </summary>
    Private Const RECV_VRS As String = "VRS  "

    ''' <summary>
    ''' Holds the unterminated tail between onData calls; it starts as Nothing, and concatenating
    ''' Nothing with data yields data.
    ''' </summary>
    Private buffer As String

    Sub New(ByVal pipename As String)
        MyBase.New(pipename)
    End Sub

    Private Sub MessageReceiver_onData(ByVal data As String) Handles MyBase.onData
        Try
            Dim message As String = String.Empty
            Dim [to] As String = String.Empty

            buffer &= data
            If buffer.Length > 0 Then
                ' For example, buffer "A\0B" splits to {"A","B"}, so "A" is handled and "B" waits;
                ' "A\0" splits to {"A",""}, so buffer is emptied.
                Dim splitted() As String = buffer.Split(vbNullChar)

                '** get last added (which is not completed, if data does not end with vbNullChar)
                If splitted(splitted.Length - 1).Length = 0 Then
                    buffer = ""
                Else
                    buffer = splitted(splitted.Length - 1)
                End If

                ' The last element is always the kept tail, so only elements before it are
                ' complete messages.
                For index As Int64 = 0 To splitted.Length - 2
                    If getReceiver(rawMessage:=splitted(index), receiver:=[to], message:=message) Then
                        LogMsg(LogCat.LOG_MSG, "Received message: '" & splitted(index) & "'")

                        Select Case [to]
                            Case RECV_VRS
                                '** VRS
                                RaiseEvent onVrsData(message)

                            Case Else
                                LogMsg(LogCat.LOG_MSG, "received message for unknown receiver: '" & [to] & "'")
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
            LogError(ex, "MessageReceiver_onData(" & data & ")", False)
        End Try
    End Sub

    ''' <summary>
    ''' For "x=VRS  \rhello" this returns True with receiver "VRS  " and message "hello". Any other
    ''' number of carriage returns logs and returns False. A header with no "=" throws, and the
    ''' Catch also returns False.
    ''' </summary>
    Private Function getReceiver(ByVal rawMessage As String, ByRef receiver As String, ByRef message As String) As Boolean
        Try
            Dim parts() As String = rawMessage.Split(vbCr)

            receiver = ""
            message = ""

            If parts.Length = 2 Then
                message = parts(1)
                ' Only the text between the first and second "=" becomes the receiver.
                receiver = parts(0).Split("=")(1)

                getReceiver = True
            Else
                LogMsg(LogCat.LOG_MSG, "Invalid message received: '" & rawMessage & "'")
                getReceiver = False
            End If
        Catch ex As Exception
            receiver = ""
            message = ""

            LogError(ex, "getReceiver(" & rawMessage & ")", False)
            getReceiver = False
        End Try
    End Function
End Class
End Namespace
