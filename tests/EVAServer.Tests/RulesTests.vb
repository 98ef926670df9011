Imports EVA_Server

''' <summary>
''' Rules the jobs rest on where a fault would not show end to end.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub EncryptDecryptRoundTripKeepsLineEndsAndUnencodedCharacters()
        ' The input holds "ß", RS and CRLF.
        Dim Text As String = "EID|15.12.26 10:00:00|CL1|15|+|Straße " & ChrW(30) & "B3" & vbCrLf
        Dim Enc As String = ModGlobals.Encrypt(Text, "k3y")
        Assert.NotEqual(Text, Enc.Substring(1))
        ' The CRLF stays plain at the end, so a line-based reader still finds where the line ends.
        Assert.EndsWith(vbCrLf, Enc)
        ' "ß" is among the characters that stay unencoded.
        Assert.Contains("ß", Enc)
        Assert.Equal(Text, ModGlobals.Decrypt(Enc, "k3y"))
        Assert.Equal(Text, ModGlobals.Encrypt(Text, ""))
    End Sub

    <Fact>
    Public Sub BerechtigungGivesLevelsByPrimaryReadWriteAndReadOnlyGroups()
        ' The user has level 2, primary group FW1, group FW2, and FW3 with a "_" prefix.
        Dim u As New EDokuUserClass("anna|pw|2|FW1|FW2|_FW3")
        ' The three arguments give levels: FW1, an empty group and "FW2X" give 2, "$FW2" in the
        ' second field gives 2, "$FW3" there gives only 1, "$FW2" in the third field gives 1, and
        ' unknown groups give 0.
        Assert.Equal(2, u("FW1", "", ""))
        Assert.Equal(2, u("", "", ""))
        Assert.Equal(2, u("FW2X", "", ""))
        Assert.Equal(2, u("OTHER", "$FW2", ""))
        Assert.Equal(1, u("OTHER", "$FW3", ""))
        Assert.Equal(1, u("OTHER", "", "$FW2"))
        Assert.Equal(0, u("OTHER", "$FW9", "$FW8"))
        ' The one-argument form takes the fields joined by "|", so "OTHER|$FW3|" gives 1 as above.
        Assert.Equal(1, u("OTHER|$FW3|"))
        Assert.Equal(0, u("OTHER"))
        Assert.Equal(2, u(""))
    End Sub

    <Fact>
    Public Sub AlarmCodesAreKeptAsWholeCodes()
        ' Setting "123" and then "12" twice leaves AS2Kennung at "12" and AS3Kennung empty, so
        ' "12" is not matched as a part of "123".
        Dim E As New EinsatzClass
        E.ASKennung = "123"
        E.ASKennung = "12"
        E.ASKennung = "12"
        Assert.Equal("12", E.AS2Kennung)
        Assert.Equal("", E.AS3Kennung)
    End Sub

End Class
