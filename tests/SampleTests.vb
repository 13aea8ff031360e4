''' <summary>
''' Rates samples against the Res1 limits from NewContext (33 and 36) and the VKO limit of 30, and
''' checks each verdict with its comments.
''' </summary>
Public Class SampleTests
    <Fact>
    Sub RatesSampleByRes1AndVko()
        Dim context = NewContext()
        AddSample(context, 20.0, 25.0)
        AddSample(context, 34.0, 25.0)
        AddSample(context, Inf, 25.0)
        ' Green 37 is past both Res1 limits and Yellow 31 is past CtMaxVKO, so the sample is
        ' Invalid, with the VKO comment raised as an error.
        AddSample(context, 37.0, 31.0)
        AddSample(context, 20.0, Inf)
        Dim result = Rate(context)
        Assert.Equal(E_RunStatus.Completed, result.RunStatus)
        Dim samples = result.SamplesResults
        AssertRes1("Positive", False, Nothing, Nothing, samples(0))
        AssertRes1("Controversial", False, "SampleReorderComment eng", "SampleReorderComment rus", samples(1))
        AssertRes1("Negative", False, Nothing, Nothing, samples(2))
        AssertRes1("Invalid", True, "SampleVKOComment eng", "SampleVKOComment rus", samples(3))
        ' A Positive Res1 makes the sample valid without its VKO.
        AssertRes1("Positive", False, Nothing, Nothing, samples(4))
    End Sub

    <Fact>
    Sub LimitsAreInclusive()
        Dim context = NewContext()
        ' Each Ct sits exactly on a limit, and every limit includes its own value.
        AddSample(context, 33.0, 25.0)
        AddSample(context, 36.0, 25.0)
        AddSample(context, Inf, 30.0)
        Dim samples = Rate(context).SamplesResults
        Assert.Equal("Positive", Res1(samples(0)).Result)
        Assert.Equal("Controversial", Res1(samples(1)).Result)
        Assert.Equal("Negative", Res1(samples(2)).Result)
    End Sub
End Class
