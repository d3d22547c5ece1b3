''' <summary>
''' Rules the jobs rest on: number formats, the digest and the settings file.
''' </summary>
<Collection("Agent")>
Public Class RuleTests
    ''' <summary>
    ''' Each row pairs a raw number with the grouping that SplitTelNumber should return when "-" is
    ''' the separator. Text with no matching rule, such as "who" or the empty string, is expected
    ''' back unchanged, while the "05" row expects Nothing.
    ''' </summary>
    <Theory>
    <InlineData("0120123456", "0120-123456")>
    <InlineData("0126712345", "01267-1-2345")>
    <InlineData("0123456789", "(0123)45-6789")>
    <InlineData("0112345678", "011-234-5678")>
    <InlineData("0312345678", "03-1234-5678")>
    <InlineData("0512345678", Nothing)>
    <InlineData("08001234567", "0800-123-4567")>
    <InlineData("09012345678", "090-1234-5678")>
    <InlineData("who", "who")>
    <InlineData("", "")>
    Public Sub SplitTelNumber_GroupsByAreaCode(ByVal number As String, ByVal expected As String)
        Assert.Equal(expected, Ui.Get(Function() SplitTelNumber(number, "-")))
    End Sub

    ''' <summary>
    ''' The two rows differ only in whether the challenge carries a qop parameter, so both digest
    ''' forms are checked with the same credentials and nonce.
    ''' </summary>
    <Theory>
    <InlineData(", qop=""auth""", "7c250e73a6046dc2d5058e8da9fc671d")>
    <InlineData("", "3d9ae34c9778edc7a35f2823f54fd64f")>
    Public Sub SetResponse_FollowsTheRfc2617Digest(ByVal qop As String, ByVal expected As String)
        ' By hand: HA1 = MD5("user201:gateway:pass201") = d933400dff64e95ebce8482682e8037c,
        ' HA2 = MD5("REGISTER:sip:127.0.0.1") = 7f83831edc2db7fc4a41972f6cbb2683,
        ' response = MD5(HA1 & ":abc123:00000001:0a4f1130:auth:" & HA2), or MD5(HA1 & ":abc123:" & HA2)
        ' when the challenge has no qop.
        Dim response As String = Ui.Get(Function()
                                             ' The three shared settings are saved first and
                                             ' written back before returning, so later tests see
                                             ' their earlier values.
                                             Dim user As String = CTI_SIP_UserID, password As String = CTI_SIP_Password, server As String = CTI_Server_IP
                                             ' REGI_Recv_Data is a private shared field, so it is
                                             ' reached by reflection to plant the 401 challenge
                                             ' that SetResponse parses.
                                             Dim field As FieldInfo = GetType(Cti_Module).GetField("REGI_Recv_Data", BindingFlags.NonPublic Or BindingFlags.Static)
                                             CTI_SIP_UserID = "user201"
                                             CTI_SIP_Password = "pass201"
                                             CTI_Server_IP = "127.0.0.1"
                                             field.SetValue(Nothing, "SIP/2.0 401 Unauthorized" & vbCrLf &
                                                            "WWW-Authenticate: Digest realm=""gateway"", nonce=""abc123"", opaque=""x"", algorithm=MD5" & qop & vbCrLf)
                                             Dim result As String = ""
                                             ' The test reads result after this call, so
                                             ' SetResponse has to fill it through a ByRef
                                             ' parameter.
                                             SetResponse(result)
                                             CTI_SIP_UserID = user
                                             CTI_SIP_Password = password
                                             CTI_Server_IP = server
                                             Return result
                                         End Function)
        Assert.Equal(expected, response)
    End Sub

    <Fact>
    Public Sub SettingsFile_GivesTheDefaultWhenMissing_AndWritingReplacesOnlyTheValue()
        ' A GUID-named file in the temp folder keeps each run apart, and the Finally block deletes
        ' it even when an assert fails.
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        Try
            ' Reading from a file that does not exist yet must return the supplied default.
            Assert.Equal("none", Ui.Get(Function() ReadINI("My_No", "Prompt", "none", file)))
            Ui.Run(Sub()
                       WriteIni("My_No", "Prompt", "201", file)
                       WriteIni("My_Port", "Prompt", "25060", file)
                       ' Writing My_No a second time must replace its value rather than add a
                       ' second entry.
                       WriteIni("My_No", "Prompt", "202", file)
                   End Sub)
            Assert.Equal({"202", "25060", "none"},
                         Ui.Get(Function() {ReadINI("My_No", "Prompt", "", file), ReadINI("My_Port", "Prompt", "", file), ReadINI("My_No", "Other", "none", file)}))
            ' The raw file is decoded as Shift-JIS and compared with CR removed, so the check
            ' holds for either line ending.
            Assert.Equal(IniText("My_No", "202", "My_Port", "25060").Replace(vbCr, ""), ReadShiftJis(file).Replace(vbCr, ""))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
