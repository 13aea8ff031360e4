''' <summary>
''' Builds contexts as the host does: series values, channel info for mix1 (Green detects
''' Res1, Yellow is the VKO) and wells in FilteredMeasuredValues, the set the plug-in rates.
''' </summary>
Module Run
    ''' <summary>
    ''' Positive infinity stands for a channel with no Ct; Fill stores it as the Ct value like any
    ''' other number.
    ''' </summary>
    Public ReadOnly Inf As Double = Double.PositiveInfinity

    Function NewContext() As CalculationContext
        Dim context As New CalculationContext()
        ' With these Res1 limits, a sample's Green Ct up to 33 rates Positive, above 33 up to 36
        ' Controversial, and otherwise Negative, as SampleTests checks.
        context.SerieValues("CtMin_Res1") = 33.0
        context.SerieValues("CtMax_Res1") = 36.0
        ' CtMaxVKO caps the Yellow Ct of samples and OK controls; the next two values cap Green in
        ' Kplus wells and Yellow in ICplus wells.
        context.SerieValues("CtMaxVKO") = 30.0
        context.SerieValues("CtMaxKplus_Res1") = 32.0
        context.SerieValues("CtMaxICplus") = 30.0
        ' These signs follow the binding names in control messages, giving texts such as (FAM+).
        context.SerieValues("FailurePos") = "+"
        context.SerieValues("FailureNeg") = "-"
        ' Each key gets an Eng and a Rus text that names the key, so a test can tell which
        ' language landed in ErrorMessage1 and which in ErrorMessage2.
        For Each key In {"SampleVKOComment", "SampleReorderComment", "BminusVKOComment", "NoDataErrorMessage"}
            context.SerieValues(key & "Eng") = key & " eng"
            context.SerieValues(key & "Rus") = key & " rus"
        Next
        context.ChannelsInfo("mix1") = New Dictionary(Of String, ChannelInfo) From {
            {"Green", New ChannelInfo With {.Name = "Green", .TestDetecting = "Res1", .ChannelBinding1 = "FAM", .ChannelBinding2 = "Green"}},
            {"Yellow", New ChannelInfo With {.Name = "Yellow", .IsVko = True, .ChannelBinding1 = "HEX", .ChannelBinding2 = "Yellow"}}}
        Return context
    End Function

    ''' <summary>A well of mix1 with the given Green and Yellow Ct.</summary>
    Function Fill(Of T As {WellValues, New})(green As Double, yellow As Double) As T
        Dim well As New T()
        Dim point As New PointValues()
        For Each channel In {("Green", green), ("Yellow", yellow)}
            Dim values As New ChannelValues()
            values.Values("Ct") = channel.Item2
            point.Channels(channel.Item1) = values
        Next
        well.Points("mix1") = point
        Return well
    End Function

    Sub AddSample(context As CalculationContext, green As Double, yellow As Double)
        context.FilteredMeasuredValues.Samples.Add(Fill(Of SampleValues)(green, yellow))
    End Sub

    Sub AddControl(context As CalculationContext, kind As String, green As Double, yellow As Double)
        ' Wells of one kind accumulate in a single list, which keeps the order in which they were
        ' added.
        If Not context.FilteredMeasuredValues.ReagentValues.ContainsKey(kind) Then
            context.FilteredMeasuredValues.ReagentValues(kind) = New List(Of WellValues)
        End If
        context.FilteredMeasuredValues.ReagentValues(kind).Add(Fill(Of WellValues)(green, yellow))
    End Sub

    Function Rate(context As CalculationContext) As ResultContext
        Dim plugin As ICalculator = New Calculator.Calculator()
        Return plugin.Calculate(context)
    End Function

    ''' <summary>
    ''' The implicit narrowing to EnumTestResult needs Option Strict Off, and it throws
    ''' InvalidCastException if Res1 holds some other TestResult.
    ''' </summary>
    Function Res1(result As EndResult) As EnumTestResult
        Return result.TestResults("Res1")
    End Function

    Function Ct(result As EndResult, channel As String) As Object
        Return result.AdditionalMixResults("mix1").ChannelResults(channel).Results("Ct")
    End Function

    Sub AssertRes1(expected As String, isError As Boolean, message1 As String, message2 As String, result As EndResult)
        Dim res = Res1(result)
        Assert.Equal(expected, res.Result)
        Assert.Equal(isError, res.IsError)
        Assert.Equal(message1, res.ErrorMessage1)
        Assert.Equal(message2, res.ErrorMessage2)
    End Sub
End Module
