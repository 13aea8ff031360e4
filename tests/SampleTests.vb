Public Class SampleTests
    <Fact>
    Sub RatesSampleByRes1AndVko()
        Dim context = NewContext()
        AddSample(context, 20.0, 25.0)
        Dim result = Rate(context)
        Assert.Equal(E_RunStatus.Completed, result.RunStatus)
        Assert.Equal("Positive", Res1(result.SamplesResults(0)).Result)
        Assert.False(Res1(result.SamplesResults(0)).IsError)
    End Sub
End Class
