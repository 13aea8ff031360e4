''' <summary>
''' Checks run-level behaviour: the NoData outcome, the MinCtParam series value that discards low Ct
''' per channel, the Ct reported for each well in order, and how string series values convert. Each
''' test builds a context with the Run helpers, rates it and inspects the ResultContext.
''' </summary>
Public Class RunTests
    <Fact>
    Sub RunWithoutCtIsNoData()
        Dim context = NewContext()
        ' No well has a finite Ct (NaN counts as none), so the whole run becomes NoData with the
        ' NoDataErrorMessage texts and no per-well results.
        AddControl(context, "Kminus", Inf, Double.NaN)
        AddSample(context, Inf, Inf)
        Dim result = Rate(context)
        Assert.Equal(E_RunStatus.NoData, result.RunStatus)
        Assert.Equal("NoDataErrorMessage eng", result.ErrorMessage1)
        Assert.Equal("NoDataErrorMessage rus", result.ErrorMessage2)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    <Fact>
    Sub MinCtParamDropsCtAtOrBelowLimit()
        Dim context = NewContext()
        ' A Ct at or below the channel's limit counts as no Ct: Green 10 and 8 become Inf, so the
        ' Kminus well is Ok and the first sample is Negative, while 10.5 survives.
        context.SerieValues("MinCtParam") = "Green=10"
        AddControl(context, "Kminus", 10.0, Inf)
        AddSample(context, 8.0, 25.0)
        AddSample(context, 10.5, 25.0)
        Dim result = Rate(context)
        AssertRes1("Ok", False, "", "", result.ReagentResults("Kminus")(0))
        Assert.Equal(Inf, Ct(result.ReagentResults("Kminus")(0), "Green"))
        AssertRes1("Negative", False, Nothing, Nothing, result.SamplesResults(0))
        Assert.Equal(Inf, Ct(result.SamplesResults(0), "Green"))
        Assert.Equal("Positive", Res1(result.SamplesResults(1)).Result)
        Assert.Equal(10.5, Ct(result.SamplesResults(1), "Green"))
    End Sub

    <Fact>
    Sub MinCtParamSkipsMalformedPartsAndCanLeaveNoData()
        Dim context = NewContext()
        ' Empty values, parts with two equals signs and the trailing empty part are ignored, so
        ' only Yellow=10 applies: Green 20 stays and Yellow 8 drops to Inf.
        context.SerieValues("MinCtParam") = "Green=;Green=30=2;Yellow=10;"
        AddSample(context, 20.0, 8.0)
        Dim sample = Rate(context).SamplesResults(0)
        Assert.Equal(20.0, Ct(sample, "Green"))
        Assert.Equal(Inf, Ct(sample, "Yellow"))

        context = NewContext()
        ' Limits of 40 remove every Ct, which leaves the run with no data.
        context.SerieValues("MinCtParam") = "Green=40;Yellow=40"
        AddSample(context, 20.0, 25.0)
        Assert.Equal(E_RunStatus.NoData, Rate(context).RunStatus)
    End Sub

    <Fact>
    Sub ReportsCtOfEveryWellInInputOrder()
        Dim context = NewContext()
        AddControl(context, "Kplus", 21.0, Inf)
        AddControl(context, "Kplus", 22.0, Inf)
        AddSample(context, 23.0, 24.0)
        AddSample(context, 25.0, 26.0)
        Dim result = Rate(context)
        Dim wells = result.ReagentResults("Kplus").Concat(result.SamplesResults).ToList()
        Dim expected = {(21.0, Inf), (22.0, Inf), (23.0, 24.0), (25.0, 26.0)}
        For i = 0 To expected.Length - 1
            Assert.Equal(expected(i).Item1, Ct(wells(i), "Green"))
            Assert.Equal(expected(i).Item2, Ct(wells(i), "Yellow"))
        Next
    End Sub

    <Fact>
    Sub AbsentControlKindGetsNoResults()
        Dim context = NewContext()
        AddControl(context, "Kminus", Inf, Inf)
        ' A kind with an empty well list gets no entry in ReagentResults.
        context.FilteredMeasuredValues.ReagentValues("Kplus") = New List(Of WellValues)
        AddSample(context, 20.0, 25.0)
        Assert.Equal({"Kminus"}, Rate(context).ReagentResults.Keys)
    End Sub

    <Fact>
    Sub SeriesNumbersConvertByVisualBasicRules()
        Dim context = NewContext()
        ' A string limit converts by Visual Basic rules, so "20" applies and Green 20 is Positive
        ' since the limit is inclusive; a non-numeric string throws InvalidCastException.
        context.SerieValues("CtMin_Res1") = "20"
        AddSample(context, 20.0, 25.0)
        Assert.Equal("Positive", Res1(Rate(context).SamplesResults(0)).Result)

        context.SerieValues("CtMin_Res1") = "low"
        Assert.Throws(Of InvalidCastException)(Function() Rate(context))
    End Sub
End Class
