''' <summary>
''' Checks three pieces of rule logic with fixed inputs: when an update counts as available, which
''' limits and edition name the entitlements give, and how the progress bar keeps its value and
''' bounds consistent. The progress bar check creates a control, so it runs on the shared window
''' thread.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' Versions are compared after parsing, so "1.2" and "1.2.0" are equal and give no update, and
    ''' an unparsable latest version such as "newest" gives none either.
    ''' </summary>
    <Theory>
    <InlineData("1.2", "1.2.0", False)>
    <InlineData("1.2.0", "1.2.1", True)>
    <InlineData("1.2.0", "newest", False)>
    Public Sub UpdateIsAvailableOnlyForAHigherParsedVersion(current As String, latest As String, expected As Boolean)
        Assert.Equal(expected, New UpdateInfo With {.CurrentVersion = current, .LatestVersion = latest}.UpdateAvailable)
    End Sub

    ''' <summary>
    ''' Development features turn on profiles and advanced options but keep the free edition's 2
    ''' destinations and name; only a supporter gets 6.
    ''' </summary>
    <Theory>
    <InlineData(False, False, 2, False, "Free Edition")>
    <InlineData(False, True, 2, True, "Free Edition")>
    <InlineData(True, False, 6, True, "Supporter Edition")>
    Public Sub EntitlementsSetTheLimits(isSupporter As Boolean, development As Boolean, destinations As Integer, featuresEnabled As Boolean, edition As String)
        Dim entitlements As New ProductEntitlements With {.IsSupporter = isSupporter, .EnableDevelopmentFeatures = development}
        Assert.Equal(destinations, entitlements.MaximumDestinations)
        Assert.Equal(featuresEnabled, entitlements.ProfilesEnabled)
        Assert.Equal(featuresEnabled, entitlements.AdvancedOptionsEnabled)
        Assert.Equal(edition, entitlements.EditionName)
    End Sub

    <Fact>
    Public Sub ProgressBarKeepsItsValueInRange()
        ' Controls are made on the window thread, which Mono's Windows Forms needs to be the first.
        TestMainForm.OnWindowThread(
            Sub()
                Using bar As New VelbedorProgressBar()
                    bar.Value = 150
                    Assert.Equal(100, bar.Value)
                    bar.Value = -5
                    Assert.Equal(0, bar.Value)
                    ' Value is 0 at this point, so raising Minimum to 50 pulls Value up to 50.
                    bar.Minimum = 50
                    Assert.Equal(50, bar.Value)
                    ' A Maximum below Minimum is raised to Minimum, and a later Minimum above
                    ' Maximum pushes Maximum up with it.
                    bar.Maximum = 10
                    Assert.Equal(50, bar.Maximum)
                    bar.Minimum = 80
                    Assert.Equal(80, bar.Maximum)
                End Using
            End Sub)
    End Sub
End Class
