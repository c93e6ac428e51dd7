''' <summary>
''' Checks a stored license number against license settings kept in the configuration database.
''' LoadLizInfo45 reads the license text, the license number and the feature settings into a
''' StructLiz45. LizTest45 passes that structure to LizString to build one canonical string, folds
''' the string into an eight-character code with GetLizNum45, and compares the code with the stored
''' number. On a mismatch it runs a 90-day trial, whose start date is stored scrambled under
''' Liz_Lizdate and is created or reset when it is missing, unreadable or in the future.
''' </summary>
Module modLiz45
    ''' <summary>
    ''' Values are stored as integers under Liz_Cbc.ORGgreater200 and written into the license
    ''' string as two hex digits, so position counts: Greater0200 is 0, GreaterUnlimited 10 and
    ''' Greater10000 13. Reordering members changes every computed license number.
    ''' </summary>
    Public Enum TypeLizCBCOrgGreater45
        Greater0200
        Greater0400
        Greater0600
        Greater0800
        Greater1200
        Greater1600
        Greater2200
        Greater3000
        Greater4000
        Greater5000
        GreaterUnlimited
        Greater6000
        Greater8000
        Greater10000
    End Enum

    ''' <summary>
    ''' Only used as the default for Liz_Cbc.LizType; the value read is stored as TypeOfCBCLiz45,
    ''' and StdEdition is 0 in both enums.
    ''' </summary>
    Public Enum TypeOfCBCLiz
        StdEdition
        EntEdition
    End Enum

    Public Enum TypeOfCBCLiz45
        StdEdition
        EntEdition
    End Enum

    Public Enum EnumPbxBusiness45
        BusinessSmall
        BusinessEnterprise
    End Enum

    Public Structure StructLizCas45
        Dim IsCas As Boolean
        Dim NstAnzahl As Long
        Dim TelAnlageGruppe As EnumPbxBusiness45
        Dim Multi As Long
    End Structure

    Public Structure StructLizCbc45
        Dim IsCBC As Boolean
        Dim SRVCounter As Long
        Dim ClientCounter As Long
        Dim ORGgreater As TypeLizCBCOrgGreater45
        Dim lizType As TypeOfCBCLiz45
    End Structure

    Public Structure StructLizVRS45
        Dim isVRS As Boolean
        Dim NumRecs As Long
    End Structure

    Public Structure StructLizSVM45
        Dim isSVM As Boolean
    End Structure

    Public Structure StructLizWeb45
        Dim IsWeb As Boolean
    End Structure

    Public Structure StructLizSec45
        Dim IsSec As Boolean
    End Structure

    Public Structure StructLizHot45
        Dim IsHot As Boolean
    End Structure

    ''' <summary>
    ''' LoadLizInfo45 fills every field except isOk and LizDemoTage, which LizTest45 sets.
    ''' </summary>
    Public Structure StructLiz45
        Dim isOk As Boolean
        Dim LizText As String
        Dim LizNum As String
        Dim LizDemoTage As Long
        Dim Mandanten As Long
        Dim Cas As StructLizCas45
        Dim Cbc As StructLizCbc45
        Dim Hot As StructLizHot45
        Dim Web As StructLizWeb45
        Dim Sec As StructLizSec45
        Dim VRS As StructLizVRS45
        Dim SVM As StructLizSVM45
    End Structure

    ''' <summary>
    ''' Each setting has a default that is used when it is absent; Val yields 0 for text that does
    ''' not start with a number. If a conversion throws, the error is logged and the partly filled
    ''' structure is returned, with the remaining fields left at 0, False or Nothing.
    ''' </summary>
    Function LoadLizInfo45() As StructLiz45
        Dim TempLiz As StructLiz45
        TempLiz = New StructLiz45
        Try
            TempLiz.LizText = CStr(evtanexDB.ReadCfg("System", "Liz_Lizenztext", "Kein Lizenztext", -1, -1))
            TempLiz.LizNum = CStr(evtanexDB.ReadCfg("System", "Liz_Lizenznummer4", "", -1, -1))
            ' Mandanten is not read from the configuration, so its digit in the license string is
            ' always 1 and the string ends in "14.5".
            TempLiz.Mandanten = 1
            TempLiz.Cas.Multi = CLng(evtanexDB.ReadCfg("System", "Liz_CAS.MultiSite", 0, -1, -1))
            TempLiz.Cas.NstAnzahl = Val(evtanexDB.ReadCfg("System", "Liz_CAS.ExtensionCount", 19, -1, -1))
            TempLiz.Cas.TelAnlageGruppe = CInt(Val(evtanexDB.ReadCfg("System", "Liz_CAS.PBXType", 1, -1, -1)))

            TempLiz.Cas.IsCas = CBool(evtanexDB.ReadCfg("System", "Liz_CAS", True, -1, -1))
            TempLiz.Sec.IsSec = CBool(evtanexDB.ReadCfg("System", "Liz_SEC", True, -1, -1))
            TempLiz.Cbc.IsCBC = CBool(evtanexDB.ReadCfg("System", "Liz_CBC", True, -1, -1))
            TempLiz.Cbc.SRVCounter = Val(evtanexDB.ReadCfg("System", "Liz_Cbc.SRVCounter", 1, -1, -1))
            TempLiz.Cbc.ClientCounter = Val(evtanexDB.ReadCfg("System", "Liz_Cbc.ClientCounter", 1, -1, -1))
            TempLiz.Cbc.ORGgreater = CInt(Val(evtanexDB.ReadCfg("System", "Liz_Cbc.ORGgreater200", 1, -1, -1)))
            TempLiz.Cbc.lizType = CInt(Val(evtanexDB.ReadCfg("System", "Liz_Cbc.LizType", TypeOfCBCLiz.StdEdition, -1, -1)))
            TempLiz.Hot.IsHot = CBool(evtanexDB.ReadCfg("System", "Liz_HOT", True, -1, -1))
            TempLiz.Web.IsWeb = CBool(evtanexDB.ReadCfg("System", "Liz_WEB", True, -1, -1))
            TempLiz.VRS.isVRS = CBool(evtanexDB.ReadCfg("System", "Liz_VRS", False, -1, -1))
            TempLiz.VRS.NumRecs = CLng(Val(evtanexDB.ReadCfg("System", "Liz_Vrs.NumRecs", 2, -1, -1)))
            TempLiz.SVM.isSVM = CBool(evtanexDB.ReadCfg("System", "Liz_SVM", False, -1, -1))
        Catch exp As Exception
            Mod_glob.LogError(exp, "LoadLizInfo45", False)
        End Try
        Return TempLiz
    End Function

    ''' <summary>
    ''' The order and width of every segment form the license format, and any change alters every
    ''' expected number. Example: text " abc " with CAS, CBC, HOT, WEB and SEC on and VRS off starts
    ''' "ABC111110".
    ''' </summary>
    Private Function LizString(ByRef Lizinfo As StructLiz45) As String
        Dim TempLiz As String
        ' Text übernehmen
        TempLiz = UCase(Trim(Lizinfo.LizText))
        ' Optionen abfragen
        TempLiz = TempLiz & IIf(Lizinfo.Cas.IsCas, 1, 0)
        TempLiz = TempLiz & IIf(Lizinfo.Cbc.IsCBC, 1, 0)
        TempLiz = TempLiz & IIf(Lizinfo.Hot.IsHot, 1, 0)
        TempLiz = TempLiz & IIf(Lizinfo.Web.IsWeb, 1, 0)
        TempLiz = TempLiz & IIf(Lizinfo.Sec.IsSec, 1, 0)
        If Lizinfo.VRS.isVRS Then TempLiz = TempLiz & "1" Else TempLiz = TempLiz & "0"

        ' Multi und NstAnzahl
        If Lizinfo.Cas.IsCas Then
            ' Right("0" & Hex(x), 2) keeps exactly two hex digits: 19 gives "13", 5 gives "05" and
            ' 300 gives "2C", because only the low two digits survive.
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(Lizinfo.Cas.Multi), 2)
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(Lizinfo.Cas.NstAnzahl), 2)
            TempLiz = TempLiz & Lizinfo.Cas.TelAnlageGruppe
        Else
            ' Five zeros match the 2+2+1 characters of the CAS branch, so later segments stay
            ' aligned.
            TempLiz = TempLiz & "00000"
        End If

        ' CBC
        If Lizinfo.Cbc.IsCBC = True Then
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(Lizinfo.Cbc.ClientCounter), 2)
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(Lizinfo.Cbc.SRVCounter), 2)
            TempLiz = TempLiz & Microsoft.VisualBasic.Right("0" & Hex(Lizinfo.Cbc.ORGgreater), 2)
            TempLiz = TempLiz & Lizinfo.Cbc.lizType
        Else
            ' Seven zeros match the 2+2+2+1 characters of the CBC branch.
            TempLiz = TempLiz & "0000000"
        End If

        If Lizinfo.Web.IsWeb Then TempLiz = TempLiz & "0" Else TempLiz = TempLiz & "0"

        ' Record counts are padded to three hex digits, so 2 becomes "002".
        If Lizinfo.VRS.isVRS Then TempLiz = TempLiz & Microsoft.VisualBasic.Right("000" & Hex(Lizinfo.VRS.NumRecs), 3) Else TempLiz = TempLiz & "000"
        ' Unlike the other flags, SVM adds a character only when it is on, so strings with SVM on
        ' are one character longer.
        If Lizinfo.SVM.isSVM Then TempLiz = TempLiz & "1"

        ' Mandanten
        TempLiz = TempLiz & Lizinfo.Mandanten
        ' Versionsnummer anhängen
        TempLiz = TempLiz & "4.5"
        Return TempLiz
    End Function
    ''' <summary>
    ''' Results are returned through the ByRef structure: isOk, plus LizDemoTage when the numbers
    ''' differ. A matching number stores the current date on every call, so a later mismatch counts
    ''' the trial from the last successful check.
    ''' </summary>
    Function LizTest45(ByRef lizInfo As StructLiz45) As Boolean
        Dim s As String, LizDate As String

        s = LizString(lizInfo)
        lizInfo.isOk = (UCase(lizInfo.LizNum) = GetLizNum45(s))

        If Not lizInfo.isOk Then        ' dann Demo oder gefälschte Lizenz
            ' LizDate lesen
            LizDate = CStr(evtanexDB.ReadCfg("System", "Liz_Lizdate", "", -1, -1))
            ' A non-zero length is treated as True.
            If Len(LizDate) Then
                LizDate = MakeScrambleUnDo(LizDate)

                ' Lizdate prüfen und ggf. frisch setzen
                If IsDate(LizDate) Then
                    ' Example: a date stored 30 days ago leaves 60 days. Nothing bounds the value
                    ' from below, so it turns negative after 90 days.
                    lizInfo.LizDemoTage = 90 - DateDiff(DateInterval.Day, CDate(LizDate), Now)
                    ' A stored date in the future gives more than 90, so the start is reset to
                    ' today.
                    If lizInfo.LizDemoTage > 90 Then
                        evtanexDB.WriteCfg("System", "Liz_Lizdate", MakeScramble(Now), -1, -1)
                        lizInfo.LizDemoTage = 90
                    End If
                Else
                    lizInfo.LizDemoTage = 90
                    evtanexDB.WriteCfg("System", "Liz_Lizdate", MakeScramble(Now), -1, -1)
                End If
            Else
                lizInfo.LizDemoTage = 90
                evtanexDB.WriteCfg("System", "Liz_Lizdate", MakeScramble(Now), -1, -1)
            End If
        Else
            evtanexDB.WriteCfg("System", "Liz_Lizdate", MakeScramble(Now), -1, -1)
        End If
    End Function

    ''' <summary>
    ''' Adds each character code weighted by its position plus one ("AB" gives 65*2 + 66*3 = 328),
    ''' then scales the sum and writes it as eight base-34 digits from 34^7 down to 34^0.
    ''' </summary>
    Private Function GetLizNum45(ByVal LizString As String) As String
        Dim LizNum As String = String.Empty
        Dim FaktN As Decimal
        Dim Nr As Byte
        Dim tempLong As Decimal
        Dim i As Long
        Try
            For i = 1 To Len(LizString)
                ' Mid$ without a length returns the rest of the string, and Asc reads only its
                ' first character.
                tempLong = tempLong + (Asc(Mid$(LizString, CInt(i))) * (i + 1))
            Next i
            ' LizString always ends with the version suffix, so the sum is positive and repeated
            ' multiplication by 5 ends the loop.
            Do While tempLong < 357158780979.0
                tempLong = tempLong * 5
            Loop
            For i = 7 To 0 Step -1
                FaktN = 34 ^ i
                ' If a quotient exceeds 255, CByte throws; the exception is logged and an empty
                ' string is returned.
                Nr = CByte(Int(tempLong / FaktN))
                ' Digits 0 to 8 become "1" to "9", 9 to 22 become "A" to "N", and 23 to 33 become
                ' "P" to "Z", so "0" and "O" never appear.
                If Nr < 9 Then
                    LizNum = LizNum & (Nr + 1)
                Else
                    If Chr(Nr + 56) < "O" Then
                        LizNum = LizNum & Chr(Nr + 56)
                    Else
                        LizNum = LizNum & Chr(Nr + 57)
                    End If
                End If
                ' The remainder carries over to the next lower power.
                tempLong = tempLong - (FaktN * Nr)
            Next

            GetLizNum45 = LizNum
        Catch exp As Exception
            Mod_glob.LogError(exp, "GetLizNum45", False)
            Return String.Empty
        End Try
    End Function
End Module
