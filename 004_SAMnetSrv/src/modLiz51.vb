''' <summary>
''' Checks a second, smaller license format in the same way: LoadLizInfo51 reads the text, the
''' number and the CAS, HOT, WEB and SEC settings, LizTest51 builds the canonical string with
''' LizString, folds it with GetLizNum51 and compares the result with the stored number. The flags
''' and the number use their own keys, but the multi-site, extension-count and PBX-type values come
''' from the same Liz_CAS.* keys as the 4.5 format. The trial start date is kept apart from the
''' other format under Liz_Lizdate51.
''' </summary>
Module modLiz51
    Public Enum EnumPbxBusiness51
        BusinessSmall
        BusinessEnterprise
    End Enum

    Public Structure StructLizCas51
        Dim IsCas As Boolean
        Dim NstAnzahl As Long
        Dim TelAnlageGruppe As EnumPbxBusiness51
        Dim Multi As Long
    End Structure

    Public Structure StructLizWeb51
        Dim IsWeb As Boolean
    End Structure

    Public Structure StructLizSec51
        Dim IsSec As Boolean
    End Structure

    Public Structure StructLizHot51
        Dim IsHot As Boolean
    End Structure

    ''' <summary>
    ''' Unlike the 4.5 structure, this one has no CBC, VRS, SVM or Mandanten fields, so none of them
    ''' enters the license string.
    ''' </summary>
    Public Structure StructLiz51
        Dim isOk As Boolean
        Dim LizText As String
        Dim LizNum As String
        Dim LizDemoTage As Long
        Dim Cas As StructLizCas51
        Dim Hot As StructLizHot51
        Dim Web As StructLizWeb51
        Dim Sec As StructLizSec51
    End Structure

    ''' <summary>
    ''' The CAS flag is read from Liz_Billing, not Liz_CAS. On an exception the error is logged and
    ''' the partly filled structure is returned.
    ''' </summary>
    Function LoadLizInfo51() As StructLiz51
        Dim TempLiz As StructLiz51
        TempLiz = New StructLiz51

        Try
            TempLiz.LizText = CStr(evtanexDB.ReadCfg("System", "Liz_Lizenztext51", "Kein Lizenztext", -1, -1))
            TempLiz.LizNum = CStr(evtanexDB.ReadCfg("System", "Liz_Lizenznummer51", "", -1, -1))
            TempLiz.Cas.Multi = Val(evtanexDB.ReadCfg("System", "Liz_CAS.MultiSite", 0, -1, -1))
            TempLiz.Cas.NstAnzahl = Val(evtanexDB.ReadCfg("System", "Liz_CAS.ExtensionCount", 19, -1, -1))
            TempLiz.Cas.TelAnlageGruppe = CInt(Val(evtanexDB.ReadCfg("System", "Liz_CAS.PBXType", 1, -1, -1)))

            TempLiz.Cas.IsCas = CBool(evtanexDB.ReadCfg("System", "Liz_Billing", True, -1, -1))
            TempLiz.Sec.IsSec = CBool(evtanexDB.ReadCfg("System", "Liz_SEC51", True, -1, -1))
            TempLiz.Hot.IsHot = CBool(evtanexDB.ReadCfg("System", "Liz_HOT51", True, -1, -1))
            TempLiz.Web.IsWeb = CBool(evtanexDB.ReadCfg("System", "Liz_WEB51", True, -1, -1))
        Catch exp As Exception
            Mod_glob.LogError(exp, "LoadLizInfo51", False)
        End Try
        Return TempLiz

    End Function

    ''' <summary>
    ''' Follows the same trial rules as LizTest45 but stores the date under Liz_Lizdate51, so the
    ''' trials of the two formats run independently. Example: with no stored date, 90 days are
    ''' granted and today is saved.
    ''' </summary>
    Function LizTest51(ByRef lizInfo As StructLiz51) As Boolean
        Dim s As String, LizDate As String

        s = LizString(lizInfo)
        lizInfo.isOk = (UCase(lizInfo.LizNum) = GetLizNum51(s))

        If Not lizInfo.isOk Then        ' dann Demo oder gefälschte Lizenz
            ' LizDate lesen
            LizDate = CStr(evtanexDB.ReadCfg("System", "Liz_Lizdate51", "", -1, -1))
            If Len(LizDate) Then
                LizDate = MakeScrambleUnDo(LizDate)

                ' Lizdate prüfen und ggf. frisch setzen
                If IsDate(LizDate) Then
                    lizInfo.LizDemoTage = 90 - DateDiff(DateInterval.Day, CDate(LizDate), Now)
                    ' A stored date in the future resets the trial start to today.
                    If lizInfo.LizDemoTage > 90 Then
                        evtanexDB.WriteCfg("System", "Liz_Lizdate51", MakeScramble(Now), -1, -1)
                        lizInfo.LizDemoTage = 90
                    End If
                Else
                    lizInfo.LizDemoTage = 90
                    evtanexDB.WriteCfg("System", "Liz_Lizdate51", MakeScramble(Now), -1, -1)
                End If
            Else
                lizInfo.LizDemoTage = 90
                evtanexDB.WriteCfg("System", "Liz_Lizdate51", MakeScramble(Now), -1, -1)
            End If
        Else
            evtanexDB.WriteCfg("System", "Liz_Lizdate51", MakeScramble(Now), -1, -1)
        End If
    End Function

    ''' <summary>
    ''' The layout is the upper-cased text, four flag digits (CAS, HOT, WEB, SEC), five CAS
    ''' characters, then "5.1". Example: text "x" with all flags on, Multi 0 and 19 extensions
    ''' starts "X11110013".
    ''' </summary>
    Private Function LizString(LizInfo As StructLiz51) As String
        Dim TempLiz As String
        ' Text übernehmen
        TempLiz = UCase(Trim(LizInfo.LizText))
        ' Optionen abfragen
        TempLiz = TempLiz & IIf(LizInfo.Cas.IsCas, 1, 0)
        TempLiz = TempLiz & IIf(LizInfo.Hot.IsHot, 1, 0)
        TempLiz = TempLiz & IIf(LizInfo.Web.IsWeb, 1, 0)
        TempLiz = TempLiz & IIf(LizInfo.Sec.IsSec, 1, 0)

        ' Multi und NstAnzahl
        If LizInfo.Cas.IsCas Then
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(LizInfo.Cas.Multi), 2)
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(LizInfo.Cas.NstAnzahl), 2)
            TempLiz = TempLiz & LizInfo.Cas.TelAnlageGruppe
        Else
            ' Five zeros keep the length equal to the CAS branch.
            TempLiz = TempLiz & "00000"
        End If
        ' Versionsnummer anhängen
        TempLiz = TempLiz & "5.1"
        Return TempLiz
    End Function

    ''' <summary>
    ''' Uses the same folding as GetLizNum45, so only the input string makes the two formats differ.
    ''' </summary>
    Private Function GetLizNum51(ByVal LizString As String) As String
        Dim LizNum As String = String.Empty
        Dim FaktN As Decimal
        Dim Nr As Byte
        Dim tempLong As Decimal
        Dim i As Long
        Try
            For i = 1 To Len(LizString)
                tempLong = tempLong + (Asc(Mid$(LizString, CInt(i))) * (i + 1))
            Next i
            ' The "5.1" suffix keeps the sum positive, so this loop ends.
            Do While tempLong < 357158780979.0
                tempLong = tempLong * 5
            Loop
            For i = 7 To 0 Step -1
                FaktN = 34 ^ i
                ' A quotient above 255 makes CByte throw, and the method then logs the error and
                ' returns an empty string.
                Nr = CByte(Int(tempLong / FaktN))
                If Nr < 9 Then
                    LizNum = LizNum & (Nr + 1)
                Else
                    ' Letters start at "A" for Nr 9, and Nr 23 and above shift by one to skip "O".
                    If Chr(Nr + 56) < "O" Then
                        LizNum = LizNum & Chr(Nr + 56)
                    Else
                        LizNum = LizNum & Chr(Nr + 57)
                    End If
                End If
                tempLong = tempLong - (FaktN * Nr)
            Next

            GetLizNum51 = LizNum
        Catch exp As Exception
            Mod_glob.LogError(exp, "GetLizNum51", False)
            Return String.Empty
        End Try
    End Function
End Module
