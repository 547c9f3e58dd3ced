Imports System.IO
Imports DalvaTec.Deployment
Imports Newtonsoft.Json.Linq

Public Class UpdateReleaseTests

    ''' <summary>
    ''' Builds a manifest that passes every rule with the given hash and size; other test files
    ''' reuse it, and single fields are then broken per test.
    ''' </summary>
    Friend Shared Function Manifest(sha256 As String, size As Long) As JObject
        Return JObject.Parse("{""schemaVersion"":1,""channel"":""stable"",""product"":""MirobexRoadTools-Road16-x64""," &
            """version"":""1.2.3.4"",""publishedUtc"":""2024-05-01T10:00:00Z""," &
            """installer"":{""url"":""https://mirobex.example/downloads/mirobex/MirobexSetup.exe"",""sha256"":""" & sha256 & """,""size"":" & size & "}," &
            """releaseNotes"":{""summary"":""fixes""},""minimumHost"":{""roburMajor"":16,""architecture"":""x64""}}")
    End Function

    ''' <summary>
    ''' An uppercase hash is stored in lowercase, and IsNewerThan is strict: equal versions are not
    ''' newer.
    ''' </summary>
    <Fact>
    Public Sub AValidManifestGivesTheReleaseWithALowercaseHash()
        Dim release = UpdateRelease.Parse(Manifest(New String("A"c, 64), 42).ToString())

        Assert.Equal(New Version(1, 2, 3, 4), release.Version)
        Assert.Equal(New String("a"c, 64), release.Sha256)
        Assert.True(release.IsNewerThan(New Version(1, 2, 3, 3)))
        Assert.False(release.IsNewerThan(New Version(1, 2, 3, 4)))
    End Sub

    ''' <summary>
    ''' Each row changes one field to break one rule, either the wrong product or host, an http URL,
    ''' a foreign host, or an encoded ".." path.
    ''' </summary>
    <Theory>
    <InlineData("product", "MirobexRoadTools-Road15-x64")>
    <InlineData("minimumHost.roburMajor", 15)>
    <InlineData("installer.url", "http://mirobex.example/downloads/mirobex/MirobexSetup.exe")>
    <InlineData("installer.url", "https://mirobex.example.evil/downloads/mirobex/MirobexSetup.exe")>
    <InlineData("installer.url", "https://mirobex.example/downloads/mirobex/%2e%2e/x.exe")>
    Public Sub AManifestBreakingATrustRuleIsRefused(path As String, value As Object)
        Dim json = Manifest(New String("a"c, 64), 42)
        ' SelectToken follows the dotted path, and Replace swaps that value inside the manifest.
        json.SelectToken(path).Replace(JToken.FromObject(value))

        ' Every broken rule must raise InvalidDataException rather than return a release.
        Assert.Throws(Of InvalidDataException)(Function() UpdateRelease.Parse(json.ToString()))
    End Sub

End Class
