' Every test works on the one Store beside the test assembly, as the program does beside its exe.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Both tests read shared resources: the shipped catalogue, and the preference table of the common
''' store.
''' </summary>
Public Class CatalogueTests
    <Fact>
    Public Sub ShippedCatalogueLoadsWithKnownCategoriesAndMatchingSteps()
        Dim categories = ScenarioLibrary.LoadCategories()
        Dim scenarios = ScenarioLibrary.LoadScenarios()
        Assert.NotEmpty(scenarios)
        For Each s In scenarios
            ' Each scenario's Category must match the Id of a loaded category.
            Assert.Contains(categories, Function(c) c.Id = s.Category)
            Assert.NotEmpty(s.StepsFr)
            ' French and English steps pair up by index, so both lists need the same count.
            Assert.Equal(s.StepsFr.Count, s.StepsEn.Count)
        Next
    End Sub

    <Fact>
    Public Sub PreferenceSetInOneStoreIsReadByTheNext()
        Dim value = Guid.NewGuid().ToString()
        Using first As New Store()
            ' The first store is closed before the second opens, so the value must have been
            ' persisted, not kept in memory.
            first.SetPreference("test-language", value)
        End Using
        Using second As New Store()
            Assert.Equal(value, second.Preference("test-language", "fr"))
            ' A missing key returns the given default.
            Assert.Equal("fr", second.Preference("test-absent", "fr"))
        End Using
    End Sub
End Class
