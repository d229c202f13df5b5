''' <summary>
''' Round-trips application settings and profiles through their services, inside a settings folder
''' owned by the test run. Settings must come back field by field, and a damaged settings file must
''' load as defaults. Bad profile names must be refused, and a profile is taken through save, load,
''' rename and delete.
''' </summary>
Public Class SettingsAndProfilesTests
    ''' <summary>
    ''' Runs before each test, so every service call reads and writes the test run's folder.
    ''' </summary>
    Public Sub New()
        UseTestAppData()
    End Sub

    <Fact>
    Public Sub SettingsComeBackAsSaved()
        Dim settings As New AppSettings With {.SourcePath = "source", .CopyWtf = True, .VerifyCopiedFiles = True}
        settings.Destinations.Add(New DestinationSettings With {.DestinationNumber = 2, .DestinationPath = "second", .SkipDestination = False})

        AppSettingsService.Save(settings)
        Dim loaded = AppSettingsService.Load()

        Assert.Equal("source", loaded.SourcePath)
        Assert.True(loaded.CopyWtf)
        ' CopyAddOns is never set, so this checks that an unset option comes back at its default.
        Assert.False(loaded.CopyAddOns)
        Assert.True(loaded.VerifyCopiedFiles)
        Dim destination = Assert.Single(loaded.Destinations)
        Assert.Equal(2, destination.DestinationNumber)
        Assert.Equal("second", destination.DestinationPath)
        Assert.False(destination.SkipDestination)
    End Sub

    ''' <summary>
    ''' Malformed JSON, a literal null and a null Destinations list must each still load with a
    ''' non-null, empty destination list.
    ''' </summary>
    <Theory>
    <InlineData("{ not json")>
    <InlineData("null")>
    <InlineData("{""SourcePath"": ""kept"", ""Destinations"": null}")>
    Public Sub BrokenSettingsFileGivesDefaults(content As String)
        Directory.CreateDirectory(AppSettingsService.SettingsDirectory)
        File.WriteAllText(Path.Combine(AppSettingsService.SettingsDirectory, "settings.json"), content)

        Dim loaded = AppSettingsService.Load()

        Assert.NotNull(loaded.Destinations)
        Assert.Empty(loaded.Destinations)
        Assert.False(loaded.CopyAddOns)
    End Sub

    ''' <summary>
    ''' A name of only spaces, a 65-character name and a name containing a slash are refused, and
    ''' each refusal must carry a readable message.
    ''' </summary>
    <Theory>
    <InlineData("   ")>
    <InlineData("12345678901234567890123456789012345678901234567890123456789012345")>
    <InlineData("Raid/Alt")>
    Public Sub ProfileNamesThatCannotBeUsedAreRefused(name As String)
        Dim refused = Assert.Throws(Of ArgumentException)(Function() ProfileService.ValidateName(name))
        Assert.False(String.IsNullOrWhiteSpace(refused.Message))
    End Sub

    <Fact>
    Public Sub ProfilesAreSavedLoadedRenamedAndDeleted()
        ' A random suffix keeps the name apart from profiles left in the shared folder by other
        ' tests.
        Dim name = "Raid " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim profile As New MoverProfile With {.Name = name, .SourcePath = "source", .EntireSource = True}
        profile.Destinations.Add(New ProfileDestination With {.DestinationNumber = 3, .DestinationPath = "third", .SkipDestination = False})
        ProfileService.Save(profile)
        ' A second profile gives the rename below a name that is already taken.
        ProfileService.Save(New MoverProfile With {.Name = name & " other"})

        ' The padded name must find the same profile, so surrounding spaces are ignored on load.
        Dim loaded = ProfileService.Load("  " & name & " ")
        Assert.Equal("source", loaded.SourcePath)
        Assert.True(loaded.EntireSource)
        Assert.Equal("third", Assert.Single(loaded.Destinations).DestinationPath)

        Assert.Throws(Of ArgumentException)(Sub() ProfileService.Rename(name, name & " other"))
        ProfileService.Rename(name, name & " renamed")
        Dim names = ProfileService.GetProfileNames()
        Assert.DoesNotContain(name, names)
        Assert.Equal(name & " renamed", ProfileService.Load(name & " renamed").Name)
        ' The list is expected in name order, where " other" sorts before " renamed".
        Assert.True(names.IndexOf(name & " other") < names.IndexOf(name & " renamed"))

        ProfileService.Delete(name & " renamed")
        Assert.DoesNotContain(name & " renamed", ProfileService.GetProfileNames())
        ' Loading a deleted profile fails with FileNotFoundException instead of returning a
        ' profile.
        Assert.Throws(Of FileNotFoundException)(Function() ProfileService.Load(name & " renamed"))
    End Sub
End Class
