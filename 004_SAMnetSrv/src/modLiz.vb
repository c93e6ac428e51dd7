Imports SAMnetSrv.Mod_glob
Imports Fenvora.EvtaNexConstants
Imports Fenvora.EvtaNexDB

Module modLiz

    Public Function CheckVersionLizOK() As Boolean
        Select Case Mod_glob.gDBVersion
            ' Versions compare as strings, so "5.01.00" exceeds "5.01" and reads gtliz51, while
            ' "5.01" itself falls through to gtliz45.
            Case Is > "5.01"

                ' True when the licence is OK or LizDemoTage is still above zero.
                Return gtliz51.isOk Or gtliz51.LizDemoTage > 0


            Case Is > "4.05"
                Return gtliz45.isOk Or gtliz45.LizDemoTage > 0
        End Select

    End Function

    ''' <summary>
    ''' Without a Case Else, versions up to "4.05" return the Boolean default False.
    ''' </summary>
    Public Function getHotLiz() As Boolean
        Select Case Mod_glob.gDBVersion
            Case Is > "5.01"
                Return gtliz51.Hot.IsHot
            Case Is > "4.05"
                Return gtliz45.Hot.IsHot

        End Select
    End Function
    Public Function getWebLiz() As Boolean
        Select Case Mod_glob.gDBVersion
            Case Is > "5.01"
                Return gtliz51.Web.IsWeb
            Case Is > "4.05"
                Return gtliz45.Web.IsWeb
            Case Else
                Return False
        End Select
    End Function
    Public Function getLizText() As String
        Select Case Mod_glob.gDBVersion
            Case Is > "5.01"
                Return gtliz51.LizText
            Case Is > "4.05"
                Return gtliz45.LizText
            Case Else
                ' Empty text for versions up to "4.05".
                Return ""
        End Select
    End Function


End Module
