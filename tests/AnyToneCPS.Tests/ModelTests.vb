Imports AnyToneCPS.Core.Models
Imports Xunit

Public Class ModelTests

    <Fact>
    Public Sub FromDeviceString_MatchesIIIIIAndPlusBeforeV1()
        ' Matching ignores case and surrounding spaces. II, 2, III, 3 and PLUS all select the II
        ' family, and a bare model selects V1. Empty or unknown strings such as "DMR-6X2" fall
        ' back to D878UVII.
        Dim families = {"ID878UV2", "d878uvii", "D578UV2", "ID578UVIII", "D578UV3", "D578UVPLUS", "ID578UV", " D878UV ", "", "DMR-6X2"}.
            Select(Function(text) RadioMemoryProfile.FromDeviceString(text).Family)

        Assert.Equal({RadioFamily.D878UVII, RadioFamily.D878UVII, RadioFamily.D578UVII, RadioFamily.D578UVII, RadioFamily.D578UVII, RadioFamily.D578UVII,
                      RadioFamily.D578UV, RadioFamily.D878UV, RadioFamily.D878UVII, RadioFamily.D878UVII}, families)
    End Sub

    <Fact>
    Public Sub RadioModelInfo_TrimsNulAndSpacePadding()
        ' NUL and space padding is removed from both ends of the model and the firmware before the
        ' family is chosen.
        Dim info As New RadioModelInfo(" ID578UV" & ChrW(0) & ChrW(0), ChrW(0) & "V1.10 ")

        Assert.Equal("ID578UV", info.RawModel)
        Assert.Equal("V1.10", info.RawVersion)
        Assert.Equal(RadioFamily.D578UV, info.Profile.Family)
        Assert.Equal("AnyTone AT-D578UV (V1 / Mobil) (Gerät: ID578UV, Firmware: V1.10)", info.DisplayName)
        ' A Nothing model also falls back to D878UVII.
        Assert.Equal(RadioFamily.D878UVII, New RadioModelInfo(Nothing, Nothing).Profile.Family)
    End Sub

    <Fact>
    Public Sub UpdateInfo_ParsesShortVersionsAndComparesThem()
        Dim parsed As Version = Nothing
        ' A leading "v" is accepted, and missing parts are filled with zero, so "v0.2" becomes
        ' 0.2.0. Blank or non-numeric text fails.
        Assert.True(UpdateInfo.TryParseVersion("v0.2", parsed))
        Assert.Equal(New Version(0, 2, 0), parsed)
        Assert.True(UpdateInfo.TryParseVersion("1", parsed))
        Assert.Equal(New Version(1, 0, 0), parsed)
        Assert.False(UpdateInfo.TryParseVersion(" ", parsed))
        Assert.False(UpdateInfo.TryParseVersion("beta", parsed))

        ' Versions are compared after parsing, so "0.1" equals "0.1.0". If either side fails to
        ' parse, the result is not newer.
        Assert.True(New UpdateInfo With {.Version = "0.1.1"}.IsNewerThan("0.1"))
        Assert.False(New UpdateInfo With {.Version = "0.1"}.IsNewerThan("0.1.0"))
        Assert.False(New UpdateInfo With {.Version = "next"}.IsNewerThan("0.1.0"))
        Assert.False(New UpdateInfo With {.Version = "1.0"}.IsNewerThan("unknown"))
        Assert.False(New UpdateInfo().IsNewerThan("0.1.0"))
    End Sub
End Class
