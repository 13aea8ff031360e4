' Turns one CalculationLib context into per-well verdicts in three passes. Calculate copies the
' series parameters and three measured-value sets (source, processed and filtered) out of the
' context dictionaries into the nested classes declared below. It then calls ExecuteCalculate and
' maps the returned EndResultsData back onto a ResultContext. ExecuteCalculate first rewrites low
' Ct values of the filtered set to positive infinity through FilterCt and decides whether any
' finite Ct is left. It then grades each Kminus, OK, Kplus and ICplus entry and each sample
' against the SerieData cut-offs using GetCtState, with the remaining helpers building result
' objects and bracketed channel lists.
Imports CalculationLib

''' <summary>
''' Every data class the calculation uses is nested here, so outside code names them as
''' Calculator.SerieData, Calculator.MeasureData and so on. The class declares no instance fields of
''' its own, so one instance carries no state from one Calculate call to the next.
''' </summary>
Public Class Calculator
    Implements CalculationLib.ICalculator

    ''' <summary>
    ''' Entry point reached through ICalculator. Every lookup is guarded with ContainsKey, so an
    ''' absent key leaves the target at its default: Nothing for strings and arrays, 0 for Double. A
    ''' present key whose value CType cannot convert throws instead. The three measured-value sets
    ''' are copied independently into separate object trees, so their group and sample counts need
    ''' not match, and only the filtered copy decides the verdicts.
    ''' </summary>
    Public Function Calculate(context As CalculationLib.CalculationContext) As CalculationLib.ResultContext Implements ICalculator.Calculate
        '1 Заполняем информацию о серии.
        Dim serieData As New SerieData()
        ' SerieValues keys match the SerieData field names one to one; the order of these blocks
        ' does not matter because each key is read on its own.
        If (context.SerieValues.ContainsKey("SampleVKOCommentEng")) Then
            serieData.SampleVKOCommentEng = CType(context.SerieValues("SampleVKOCommentEng"), String)
        End If
        If (context.SerieValues.ContainsKey("SampleReorderCommentRus")) Then
            serieData.SampleReorderCommentRus = CType(context.SerieValues("SampleReorderCommentRus"), String)
        End If
        If (context.SerieValues.ContainsKey("SampleVKOCommentRus")) Then
            serieData.SampleVKOCommentRus = CType(context.SerieValues("SampleVKOCommentRus"), String)
        End If
        If (context.SerieValues.ContainsKey("BminusVKOCommentEng")) Then
            serieData.BminusVKOCommentEng = CType(context.SerieValues("BminusVKOCommentEng"), String)
        End If
        If (context.SerieValues.ContainsKey("NoDataErrorMessageEng")) Then
            serieData.NoDataErrorMessageEng = CType(context.SerieValues("NoDataErrorMessageEng"), String)
        End If
        If (context.SerieValues.ContainsKey("NoDataErrorMessageRus")) Then
            serieData.NoDataErrorMessageRus = CType(context.SerieValues("NoDataErrorMessageRus"), String)
        End If
        If (context.SerieValues.ContainsKey("SampleReorderCommentEng")) Then
            serieData.SampleReorderCommentEng = CType(context.SerieValues("SampleReorderCommentEng"), String)
        End If
        If (context.SerieValues.ContainsKey("BminusVKOCommentRus")) Then
            serieData.BminusVKOCommentRus = CType(context.SerieValues("BminusVKOCommentRus"), String)
        End If
        ' An absent CtMax_Res1 or CtMin_Res1 stays 0. GetCtState then compares against 0, so every
        ' positive determined Ct on a Res1 channel would rank High and end Negative.
        If (context.SerieValues.ContainsKey("CtMax_Res1")) Then
            serieData.CtMax_Res1 = CType(context.SerieValues("CtMax_Res1"), Double)
        End If
        ' FailureNeg and FailurePos are the suffixes AppendChannelBinding writes after each
        ' channel binding in the reagent error comments; which one is used depends on the reagent
        ' rule and the channel kind.
        If (context.SerieValues.ContainsKey("FailureNeg")) Then
            serieData.FailureNeg = CType(context.SerieValues("FailureNeg"), String)
        End If
        If (context.SerieValues.ContainsKey("FailurePos")) Then
            serieData.FailurePos = CType(context.SerieValues("FailurePos"), String)
        End If
        If (context.SerieValues.ContainsKey("CtMin_Res1")) Then
            serieData.CtMin_Res1 = CType(context.SerieValues("CtMin_Res1"), Double)
        End If
        ' CtMaxKplus_Res1 is read only by the Kplus rule, against the Res1 channel of each Kplus
        ' entry.
        If (context.SerieValues.ContainsKey("CtMaxKplus_Res1")) Then
            serieData.CtMaxKplus_Res1 = CType(context.SerieValues("CtMaxKplus_Res1"), Double)
        End If
        ' CtMaxVKO is the cut-off shared by the OK rule and the sample validity check. If it is
        ' absent it stays 0, and any positive VKO Ct then counts as above it.
        If (context.SerieValues.ContainsKey("CtMaxVKO")) Then
            serieData.CtMaxVKO = CType(context.SerieValues("CtMaxVKO"), Double)
        End If
        ' CtMaxICplus is read only by the ICplus rule, against the VKO channel of each ICplus
        ' entry.
        If (context.SerieValues.ContainsKey("CtMaxICplus")) Then
            serieData.CtMaxICplus = CType(context.SerieValues("CtMaxICplus"), Double)
        End If
        If (context.SerieValues.ContainsKey("CtMaxNCE")) Then
            serieData.CtMaxNCE = CType(context.SerieValues("CtMaxNCE"), Double)
        End If
        ' MinCtParam is the raw text FilterCt parses into per-channel lower Ct limits; leaving the
        ' key out, or sending empty text, turns that filtering off.
        If (context.SerieValues.ContainsKey("MinCtParam")) Then
            serieData.MinCtParam = CType(context.SerieValues("MinCtParam"), String)
        End If

        '2 Заполняем измеренные значения контрольных образцов.
        Dim PrimaryRunResults As New RunResultsData()
        PrimaryRunResults.RunValues.Green = New RunDataForChannel()
        PrimaryRunResults.RunValues.Yellow = New RunDataForChannel()
        Dim threasholdDictionary As Dictionary(Of String, Object)
        If (context.SourceMeasuredValues.RunValues.ContainsKey("Threashold")) Then
            If (TypeOf (context.SourceMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object)) Then
                threasholdDictionary = context.SourceMeasuredValues.RunValues("Threashold")
            End If
        End If
        ' A group is copied only when its key exists, its list is not Nothing and it holds at
        ' least one entry. AndAlso stops at the first failed test, so a missing key is never
        ' indexed. Otherwise PrimaryRunResults.Reagents.Kminus stays Nothing, which the later code
        ' treats as an absent group.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso context.SourceMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0) Then
            ' The array is sized from Count, so index i, advanced once per entry, fills every slot
            ' in list order. An entry without mix1 still gets a MeasureData, only with an empty
            ' dictionary, which keeps slots aligned with the source list.
            ReDim PrimaryRunResults.Reagents.Kminus(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1)
            Dim i = 0
            ' The For Each order of the source list becomes the array order here and, after
            ' grading, the order of the Kminus list in the returned context.
            For Each reagentMeasure In context.SourceMeasuredValues.ReagentValues("Kminus")
                ' Each entry gets its own dictionaries. PointData and MeasureData keep the
                ' dictionary they are given rather than copying it, so reusing one dictionary
                ' across entries would make every entry see the same channels.
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                ' Only the point named mix1 and only its Yellow and Green channels are read; any
                ' other point or channel in the source is not carried over.
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        ' A new ChannelData starts with Ct 0. When the Ct key is absent the
                        ' channel keeps 0, which IsCtDetermined treats as a finite, determined
                        ' value.
                        Dim c1 = New ChannelData()
                        ' Info comes from the context's channel description for mix1. The reagent
                        ' rules, the sample rule, FilterCt and CreateEndResult all read IsVko,
                        ' TestDetecting, Name or the ChannelBinding values from it.
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        ' CType converts the boxed value to Double; a value that cannot be
                        ' converted throws and ends the whole Calculate call.
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        ' The curve array is carried along with the channel; the verdicts in this
                        ' file are derived from Ct and Info alone.
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        ' The dictionary key is the fixed text Yellow, while FilterCt and
                        ' CreateEndResult look channels up by Info.Name. For CreateEndResult that
                        ' name must also be Green or Yellow.
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        ' Green gets the same Info lookup under its own key. Without a
                        ' ChannelsInfo entry for mix1 and Green, Info stays Nothing.
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    ' PointData copies the Yellow and Green entries into its fields when it is
                    ' constructed, so the dictionary must be complete before this call.
                    Dim p1 = New PointData(channelsDictionary)
                    ' CreateEndResult uses MixName as the key into the pre-built additional-result
                    ' mixes, whose only key is mix1, so this value must stay mix1.
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                ' MeasureData is built even when pointsDictionary is empty; such an entry has no
                ' channels and contributes nothing to any rule.
                PrimaryRunResults.Reagents.Kminus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' Kplus is copied exactly as Kminus above; only the source key and the target array
        ' differ.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("Kplus") AndAlso context.SourceMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kplus").Count > 0) Then
            ReDim PrimaryRunResults.Reagents.Kplus(context.SourceMeasuredValues.ReagentValues("Kplus").Count - 1)
            ' i restarts at 0 for each group because every group has its own array.
            Dim i = 0
            For Each reagentMeasure In context.SourceMeasuredValues.ReagentValues("Kplus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                PrimaryRunResults.Reagents.Kplus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' OK entries follow the same copy pattern. The OK rule later reads each copied channel's
        ' Info.IsVko to choose between its VKO check and its contamination check.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("OK") AndAlso context.SourceMeasuredValues.ReagentValues("OK") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("OK").Count > 0) Then
            ReDim PrimaryRunResults.Reagents.OK(context.SourceMeasuredValues.ReagentValues("OK").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.SourceMeasuredValues.ReagentValues("OK")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                PrimaryRunResults.Reagents.OK(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' ICplus is the last reagent group copied from the source set. Each group has its own
        ' block, so a new group needs a field in ReagentsData and a matching block in each of the
        ' three sets. FilterCt picks the new field up by reflection.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("ICplus") AndAlso context.SourceMeasuredValues.ReagentValues("ICplus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("ICplus").Count > 0) Then
            ReDim PrimaryRunResults.Reagents.ICplus(context.SourceMeasuredValues.ReagentValues("ICplus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.SourceMeasuredValues.ReagentValues("ICplus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                PrimaryRunResults.Reagents.ICplus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If

        '3 Заполняем измеренные значения образцов.
        ReDim PrimaryRunResults.Samples(context.SourceMeasuredValues.Samples.Count - 1)
        ' With zero samples, the ReDim above gives an upper bound of -1, which is an empty array,
        ' so the loop body never runs. The Samples list itself is not checked for Nothing.
        Dim si = 0
        ' Sample order is kept, so position in this array matches position in the context's sample
        ' list.
        For Each sample In context.SourceMeasuredValues.Samples
            Dim pointsDictionary = New Dictionary(Of String, PointData)
            ' Sample points are read with the same mix1, Yellow and Green rule as the reagent
            ' entries.
            If (sample.Points.ContainsKey("mix1")) Then
                Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                If (sample.Points("mix1").Channels.ContainsKey("Yellow")) Then
                    Dim c1 = New ChannelData()
                    If (context.ChannelsInfo.ContainsKey("mix1")) Then
                        If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                            c1.Info = context.ChannelsInfo("mix1")("Yellow")
                        End If
                    End If
                    If (sample.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                        c1.Ct = CType(sample.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                    End If
                    If (sample.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                        c1.FluorescenceValues = CType(sample.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                    End If
                    channelsDictionary.Add("Yellow", c1)
                End If
                If (sample.Points("mix1").Channels.ContainsKey("Green")) Then
                    Dim c2 = New ChannelData()
                    If (context.ChannelsInfo.ContainsKey("mix1")) Then
                        If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                            c2.Info = context.ChannelsInfo("mix1")("Green")
                        End If
                    End If
                    If (sample.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                        c2.Ct = CType(sample.Points("mix1").Channels("Green").Values("Ct"), Double)
                    End If
                    If (sample.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                        c2.FluorescenceValues = CType(sample.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                    End If
                    channelsDictionary.Add("Green", c2)
                End If
                Dim p1 = New PointData(channelsDictionary)
                p1.MixName = "mix1"
                pointsDictionary.Add("mix1", p1)
            End If
            ' SampleMeasureData adds Age, Sex and Biomaterial on top of the mix dictionary; only
            ' Biomaterial needs a mapping from text.
            PrimaryRunResults.Samples(si) = New SampleMeasureData(pointsDictionary)
            PrimaryRunResults.Samples(si).Age = sample.Age
            PrimaryRunResults.Samples(si).Sex = sample.Sex
            ' Biomaterial text is compared against each enum member name in turn. Text that
            ' matches none leaves the field at 0, which is NotDetermined because that member comes
            ' first in E_Biomaterials.
            If (sample.Biomaterial = "NotDetermined") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (sample.Biomaterial = "Alveolarwash") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Alveolarwash
            ElseIf (sample.Biomaterial = "Aspirate") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Aspirate
            ElseIf (sample.Biomaterial = "Tissue") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Tissue
            ElseIf (sample.Biomaterial = "Smear") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Smear
            ElseIf (sample.Biomaterial = "Sputum") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Sputum
            ElseIf (sample.Biomaterial = "Other") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Other
            ElseIf (sample.Biomaterial = "Lavage") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Lavage
            ElseIf (sample.Biomaterial = "Culture") Then
                PrimaryRunResults.Samples(si).Biomaterial = E_Biomaterials.Culture
            End If
            si = si + 1
        Next

        '4  Заполняем обработанные значения контрольных образцов.
        Dim ProcessedRunResults As New RunResultsData()
        ProcessedRunResults.RunValues.Green = New RunDataForChannel()
        ProcessedRunResults.RunValues.Yellow = New RunDataForChannel()
        Dim threasholdDictionary2 As Dictionary(Of String, Object)
        If (context.ProcessedMeasuredValues.RunValues.ContainsKey("Threashold")) Then
            If (TypeOf (context.ProcessedMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object)) Then
                threasholdDictionary2 = context.ProcessedMeasuredValues.RunValues("Threashold")
            End If
        End If
        ' The processed reagents use the same guard as the source set. A group absent here stays
        ' Nothing even if the source set had it.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0) Then
            ReDim ProcessedRunResults.Reagents.Kminus(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                ProcessedRunResults.Reagents.Kminus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' Processed Kplus entries, copied the same way as processed Kminus.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kplus") AndAlso context.ProcessedMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kplus").Count > 0) Then
            ReDim ProcessedRunResults.Reagents.Kplus(context.ProcessedMeasuredValues.ReagentValues("Kplus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.ProcessedMeasuredValues.ReagentValues("Kplus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                ProcessedRunResults.Reagents.Kplus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' Processed OK entries, copied the same way.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("OK") AndAlso context.ProcessedMeasuredValues.ReagentValues("OK") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("OK").Count > 0) Then
            ReDim ProcessedRunResults.Reagents.OK(context.ProcessedMeasuredValues.ReagentValues("OK").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.ProcessedMeasuredValues.ReagentValues("OK")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                ProcessedRunResults.Reagents.OK(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' Processed ICplus entries, copied the same way.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("ICplus") AndAlso context.ProcessedMeasuredValues.ReagentValues("ICplus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("ICplus").Count > 0) Then
            ReDim ProcessedRunResults.Reagents.ICplus(context.ProcessedMeasuredValues.ReagentValues("ICplus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.ProcessedMeasuredValues.ReagentValues("ICplus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                ProcessedRunResults.Reagents.ICplus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If

        '5 Заполняем обработанные значения образцов.
        ReDim ProcessedRunResults.Samples(context.ProcessedMeasuredValues.Samples.Count - 1)
        ' j plays the role that si played for the source samples; it indexes the processed Samples
        ' array.
        Dim j = 0
        ' The processed sample count comes from its own list and may differ from the source sample
        ' count.
        For Each sample In context.ProcessedMeasuredValues.Samples
            Dim pointsDictionary = New Dictionary(Of String, PointData)
            If (sample.Points.ContainsKey("mix1")) Then
                Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                If (sample.Points("mix1").Channels.ContainsKey("Yellow")) Then
                    Dim c1 = New ChannelData()
                    If (context.ChannelsInfo.ContainsKey("mix1")) Then
                        If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                            c1.Info = context.ChannelsInfo("mix1")("Yellow")
                        End If
                    End If
                    If (sample.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                        c1.Ct = CType(sample.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                    End If
                    If (sample.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                        c1.FluorescenceValues = CType(sample.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                    End If
                    channelsDictionary.Add("Yellow", c1)
                End If
                If (sample.Points("mix1").Channels.ContainsKey("Green")) Then
                    Dim c2 = New ChannelData()
                    If (context.ChannelsInfo.ContainsKey("mix1")) Then
                        If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                            c2.Info = context.ChannelsInfo("mix1")("Green")
                        End If
                    End If
                    If (sample.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                        c2.Ct = CType(sample.Points("mix1").Channels("Green").Values("Ct"), Double)
                    End If
                    If (sample.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                        c2.FluorescenceValues = CType(sample.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                    End If
                    channelsDictionary.Add("Green", c2)
                End If
                Dim p1 = New PointData(channelsDictionary)
                p1.MixName = "mix1"
                pointsDictionary.Add("mix1", p1)
            End If
            ' Age and Sex are copied as given.
            ProcessedRunResults.Samples(j) = New SampleMeasureData(pointsDictionary)
            ProcessedRunResults.Samples(j).Age = sample.Age
            ProcessedRunResults.Samples(j).Sex = sample.Sex
            If (sample.Biomaterial = "NotDetermined") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (sample.Biomaterial = "Alveolarwash") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Alveolarwash
            ElseIf (sample.Biomaterial = "Aspirate") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Aspirate
            ElseIf (sample.Biomaterial = "Tissue") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Tissue
            ElseIf (sample.Biomaterial = "Smear") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Smear
            ElseIf (sample.Biomaterial = "Sputum") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Sputum
            ElseIf (sample.Biomaterial = "Other") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Other
            ElseIf (sample.Biomaterial = "Lavage") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Lavage
            ElseIf (sample.Biomaterial = "Culture") Then
                ProcessedRunResults.Samples(j).Biomaterial = E_Biomaterials.Culture
            End If
            j = j + 1
        Next

        '6 Заполняем фильтрованные значения контрольных образцов.
        Dim FilteredRunResults As New RunResultsData()
        ' The filtered set is the one ExecuteCalculate both rewrites and grades. After that call
        ' its ChannelData objects hold positive infinity wherever MinCtParam cut a Ct.
        FilteredRunResults.RunValues.Green = New RunDataForChannel()
        FilteredRunResults.RunValues.Yellow = New RunDataForChannel()
        Dim threasholdDictionary3 As Dictionary(Of String, Object)
        If (context.FilteredMeasuredValues.RunValues.ContainsKey("Threashold")) Then
            If (TypeOf (context.FilteredMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object)) Then
                threasholdDictionary3 = context.FilteredMeasuredValues.RunValues("Threashold")
            End If
        End If
        ' The Kminus rule grades these filtered Kminus entries. Their index order becomes the
        ' order of the Kminus list in the returned context.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0) Then
            ReDim FilteredRunResults.Reagents.Kminus(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.FilteredMeasuredValues.ReagentValues("Kminus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                FilteredRunResults.Reagents.Kminus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' The Kplus rule grades these filtered Kplus entries.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kplus") AndAlso context.FilteredMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kplus").Count > 0) Then
            ReDim FilteredRunResults.Reagents.Kplus(context.FilteredMeasuredValues.ReagentValues("Kplus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.FilteredMeasuredValues.ReagentValues("Kplus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                FilteredRunResults.Reagents.Kplus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' The OK rule grades these filtered OK entries.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("OK") AndAlso context.FilteredMeasuredValues.ReagentValues("OK") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("OK").Count > 0) Then
            ReDim FilteredRunResults.Reagents.OK(context.FilteredMeasuredValues.ReagentValues("OK").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.FilteredMeasuredValues.ReagentValues("OK")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                FilteredRunResults.Reagents.OK(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If
        ' The ICplus rule grades these filtered ICplus entries. Any group left Nothing here is
        ' skipped by both FilterCt and the grading.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("ICplus") AndAlso context.FilteredMeasuredValues.ReagentValues("ICplus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("ICplus").Count > 0) Then
            ReDim FilteredRunResults.Reagents.ICplus(context.FilteredMeasuredValues.ReagentValues("ICplus").Count - 1)
            Dim i = 0
            For Each reagentMeasure In context.FilteredMeasuredValues.ReagentValues("ICplus")
                Dim pointsDictionary = New Dictionary(Of String, PointData)
                If (reagentMeasure.Points.ContainsKey("mix1")) Then
                    Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Yellow")) Then
                        Dim c1 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                                c1.Info = context.ChannelsInfo("mix1")("Yellow")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                            c1.Ct = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                            c1.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Yellow", c1)
                    End If
                    If (reagentMeasure.Points("mix1").Channels.ContainsKey("Green")) Then
                        Dim c2 = New ChannelData()
                        If (context.ChannelsInfo.ContainsKey("mix1")) Then
                            If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                                c2.Info = context.ChannelsInfo("mix1")("Green")
                            End If
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                            c2.Ct = CType(reagentMeasure.Points("mix1").Channels("Green").Values("Ct"), Double)
                        End If
                        If (reagentMeasure.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                            c2.FluorescenceValues = CType(reagentMeasure.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                        End If
                        channelsDictionary.Add("Green", c2)
                    End If
                    Dim p1 = New PointData(channelsDictionary)
                    p1.MixName = "mix1"
                    pointsDictionary.Add("mix1", p1)
                End If
                FilteredRunResults.Reagents.ICplus(i) = New MeasureData(pointsDictionary)
                i = i + 1
            Next
        End If

        '7 Заполняем фильтрованные значения образцов.
        ReDim FilteredRunResults.Samples(context.FilteredMeasuredValues.Samples.Count - 1)
        ' k indexes the filtered samples. Their order is the order of SamplesResults in the
        ' returned context, so callers match results to samples by position.
        Dim k = 0
        ' Only this sample list decides whether the run has any finite Ct among the samples.
        For Each sample In context.FilteredMeasuredValues.Samples
            Dim pointsDictionary = New Dictionary(Of String, PointData)
            If (sample.Points.ContainsKey("mix1")) Then
                Dim channelsDictionary = New Dictionary(Of String, ChannelData)
                If (sample.Points("mix1").Channels.ContainsKey("Yellow")) Then
                    Dim c1 = New ChannelData()
                    If (context.ChannelsInfo.ContainsKey("mix1")) Then
                        If (context.ChannelsInfo("mix1").ContainsKey("Yellow")) Then
                            c1.Info = context.ChannelsInfo("mix1")("Yellow")
                        End If
                    End If
                    If (sample.Points("mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then
                        c1.Ct = CType(sample.Points("mix1").Channels("Yellow").Values("Ct"), Double)
                    End If
                    If (sample.Points("mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then
                        c1.FluorescenceValues = CType(sample.Points("mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
                    End If
                    channelsDictionary.Add("Yellow", c1)
                End If
                If (sample.Points("mix1").Channels.ContainsKey("Green")) Then
                    Dim c2 = New ChannelData()
                    If (context.ChannelsInfo.ContainsKey("mix1")) Then
                        If (context.ChannelsInfo("mix1").ContainsKey("Green")) Then
                            c2.Info = context.ChannelsInfo("mix1")("Green")
                        End If
                    End If
                    If (sample.Points("mix1").Channels("Green").Values.ContainsKey("Ct")) Then
                        c2.Ct = CType(sample.Points("mix1").Channels("Green").Values("Ct"), Double)
                    End If
                    If (sample.Points("mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then
                        c2.FluorescenceValues = CType(sample.Points("mix1").Channels("Green").Values("FluorescenceValues"), Double())
                    End If
                    channelsDictionary.Add("Green", c2)
                End If
                Dim p1 = New PointData(channelsDictionary)
                p1.MixName = "mix1"
                pointsDictionary.Add("mix1", p1)
            End If
            ' The filtered sample data is what CreateEndResult later copies into the reported Ct
            ' values.
            FilteredRunResults.Samples(k) = New SampleMeasureData(pointsDictionary)
            FilteredRunResults.Samples(k).Age = sample.Age
            FilteredRunResults.Samples(k).Sex = sample.Sex
            If (sample.Biomaterial = "NotDetermined") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (sample.Biomaterial = "Alveolarwash") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Alveolarwash
            ElseIf (sample.Biomaterial = "Aspirate") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Aspirate
            ElseIf (sample.Biomaterial = "Tissue") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Tissue
            ElseIf (sample.Biomaterial = "Smear") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Smear
            ElseIf (sample.Biomaterial = "Sputum") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Sputum
            ElseIf (sample.Biomaterial = "Other") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Other
            ElseIf (sample.Biomaterial = "Lavage") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Lavage
            ElseIf (sample.Biomaterial = "Culture") Then
                FilteredRunResults.Samples(k).Biomaterial = E_Biomaterials.Culture
            End If
            k = k + 1
        Next

        '8 Вычисляем результаты.
        Dim erd = ExecuteCalculate(serieData, PrimaryRunResults, ProcessedRunResults, FilteredRunResults)

        '9 Результаты на отправку.
        Dim result As New CalculationLib.ResultContext()
        ' RunStatus and the two run comments come straight from ExecuteCalculate. The comments are
        ' filled from the NoData messages only when no finite Ct is left anywhere after filtering;
        ' on a completed run they stay Nothing.
        result.RunStatus = erd.RunStatus
        result.ErrorMessage1 = erd.RunComment1
        result.ErrorMessage2 = erd.RunComment2
        ' A group is added to ReagentResults only when ExecuteCalculate produced an array for it.
        ' That happens when the filtered set had the group and the run was not NoData, so a NoData
        ' run adds no reagent keys at all.
        If (erd.Reagents.Kminus IsNot Nothing) Then
            Dim list = New List(Of CalculationLib.EndResult)
            result.ReagentResults.Add("Kminus", list)
            If (erd.Reagents.Kminus IsNot Nothing) Then
                For Each e1 In erd.Reagents.Kminus
                    ' Each graded Kminus entry gets one EndResult, appended in the same order as
                    ' the filtered entries.
                    Dim endRes = New EndResult()
                    list.Add(endRes)
                    ' EndResultData creates Res1 in its field initializer, so this branch runs for
                    ' every entry built through CreateEndResult.
                    If (e1.Res1 IsNot Nothing) Then
                        Dim enumResult As New EnumTestResult()
                        If (endRes.TestResults.ContainsKey("Res1")) Then
                            enumResult = endRes.TestResults("Res1")
                        Else
                            endRes.TestResults.Add("Res1", enumResult)
                        End If
                        ' IsError and both messages are copied as the grading left them. Ok
                        ' reagents carry empty text, except OK entries that hold the BminusVKO
                        ' comments.
                        enumResult.ErrorMessage1 = e1.Res1.ErrorMessage1
                        enumResult.ErrorMessage2 = e1.Res1.ErrorMessage2
                        enumResult.IsError = e1.Res1.IsError
                        ' Each Res1AvailableValues member is written out as its own name. The
                        ' chain covers all seven members, so the text always equals one of those
                        ' names.
                        If (e1.Res1.Result = Calculator.Res1AvailableValues.Positive) Then
                            enumResult.Result = "Positive"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Negative) Then
                            enumResult.Result = "Negative"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Controversial) Then
                            enumResult.Result = "Controversial"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Invalid) Then
                            enumResult.Result = "Invalid"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Ok) Then
                            enumResult.Result = "Ok"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Failure) Then
                            enumResult.Result = "Error_Failure"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Contamination) Then
                            enumResult.Result = "Error_Contamination"
                        End If
                    End If
                    ' mix1 with both a Green and a Yellow Ct is always reported, whatever channels
                    ' the well had. A channel missing from the well reports 0, because
                    ' CreateEndResult never wrote to its pre-built slot.
                    Dim amr = New AdditionalResultForMix()
                    endRes.AdditionalMixResults.Add("mix1", amr)
                    ' Green is added before Yellow, and each channel gets its own
                    ' AdditionalResultForChannel holding a single Ct entry.
                    Dim acr As AdditionalResultForChannel = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Green", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        ' The value is the filtered Ct, so a Ct that FilterCt cut is reported as
                        ' positive infinity rather than its measured value.
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct)
                    End If
                    ' acr is replaced by a fresh object so that the Yellow entry does not share
                    ' the Green entry's Results.
                    acr = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Yellow", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' Kplus results are mapped exactly as the Kminus results above, under the key Kplus.
        If (erd.Reagents.Kplus IsNot Nothing) Then
            Dim list = New List(Of CalculationLib.EndResult)
            result.ReagentResults.Add("Kplus", list)
            If (erd.Reagents.Kplus IsNot Nothing) Then
                For Each e1 In erd.Reagents.Kplus
                    Dim endRes = New EndResult()
                    list.Add(endRes)
                    If (e1.Res1 IsNot Nothing) Then
                        Dim enumResult As New EnumTestResult()
                        If (endRes.TestResults.ContainsKey("Res1")) Then
                            enumResult = endRes.TestResults("Res1")
                        Else
                            endRes.TestResults.Add("Res1", enumResult)
                        End If
                        enumResult.ErrorMessage1 = e1.Res1.ErrorMessage1
                        enumResult.ErrorMessage2 = e1.Res1.ErrorMessage2
                        enumResult.IsError = e1.Res1.IsError
                        If (e1.Res1.Result = Calculator.Res1AvailableValues.Positive) Then
                            enumResult.Result = "Positive"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Negative) Then
                            enumResult.Result = "Negative"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Controversial) Then
                            enumResult.Result = "Controversial"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Invalid) Then
                            enumResult.Result = "Invalid"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Ok) Then
                            enumResult.Result = "Ok"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Failure) Then
                            enumResult.Result = "Error_Failure"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Contamination) Then
                            enumResult.Result = "Error_Contamination"
                        End If
                    End If
                    Dim amr = New AdditionalResultForMix()
                    endRes.AdditionalMixResults.Add("mix1", amr)
                    Dim acr As AdditionalResultForChannel = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Green", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct)
                    End If
                    acr = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Yellow", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' OK results are mapped the same way, under the key OK.
        If (erd.Reagents.OK IsNot Nothing) Then
            Dim list = New List(Of CalculationLib.EndResult)
            result.ReagentResults.Add("OK", list)
            If (erd.Reagents.OK IsNot Nothing) Then
                For Each e1 In erd.Reagents.OK
                    Dim endRes = New EndResult()
                    list.Add(endRes)
                    If (e1.Res1 IsNot Nothing) Then
                        Dim enumResult As New EnumTestResult()
                        If (endRes.TestResults.ContainsKey("Res1")) Then
                            enumResult = endRes.TestResults("Res1")
                        Else
                            endRes.TestResults.Add("Res1", enumResult)
                        End If
                        enumResult.ErrorMessage1 = e1.Res1.ErrorMessage1
                        enumResult.ErrorMessage2 = e1.Res1.ErrorMessage2
                        enumResult.IsError = e1.Res1.IsError
                        If (e1.Res1.Result = Calculator.Res1AvailableValues.Positive) Then
                            enumResult.Result = "Positive"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Negative) Then
                            enumResult.Result = "Negative"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Controversial) Then
                            enumResult.Result = "Controversial"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Invalid) Then
                            enumResult.Result = "Invalid"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Ok) Then
                            enumResult.Result = "Ok"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Failure) Then
                            enumResult.Result = "Error_Failure"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Contamination) Then
                            enumResult.Result = "Error_Contamination"
                        End If
                    End If
                    Dim amr = New AdditionalResultForMix()
                    endRes.AdditionalMixResults.Add("mix1", amr)
                    Dim acr As AdditionalResultForChannel = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Green", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct)
                    End If
                    acr = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Yellow", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' ICplus results are mapped the same way, under the key ICplus.
        If (erd.Reagents.ICplus IsNot Nothing) Then
            Dim list = New List(Of CalculationLib.EndResult)
            result.ReagentResults.Add("ICplus", list)
            If (erd.Reagents.ICplus IsNot Nothing) Then
                For Each e1 In erd.Reagents.ICplus
                    Dim endRes = New EndResult()
                    list.Add(endRes)
                    If (e1.Res1 IsNot Nothing) Then
                        Dim enumResult As New EnumTestResult()
                        If (endRes.TestResults.ContainsKey("Res1")) Then
                            enumResult = endRes.TestResults("Res1")
                        Else
                            endRes.TestResults.Add("Res1", enumResult)
                        End If
                        enumResult.ErrorMessage1 = e1.Res1.ErrorMessage1
                        enumResult.ErrorMessage2 = e1.Res1.ErrorMessage2
                        enumResult.IsError = e1.Res1.IsError
                        If (e1.Res1.Result = Calculator.Res1AvailableValues.Positive) Then
                            enumResult.Result = "Positive"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Negative) Then
                            enumResult.Result = "Negative"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Controversial) Then
                            enumResult.Result = "Controversial"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Invalid) Then
                            enumResult.Result = "Invalid"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Ok) Then
                            enumResult.Result = "Ok"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Failure) Then
                            enumResult.Result = "Error_Failure"
                        ElseIf (e1.Res1.Result = Calculator.Res1AvailableValues.Error_Contamination) Then
                            enumResult.Result = "Error_Contamination"
                        End If
                    End If
                    Dim amr = New AdditionalResultForMix()
                    endRes.AdditionalMixResults.Add("mix1", amr)
                    Dim acr As AdditionalResultForChannel = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Green", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Green.Ct)
                    End If
                    acr = New AdditionalResultForChannel()
                    amr.ChannelResults.Add("Yellow", acr)
                    If (acr.Results.ContainsKey("Ct")) Then
                        acr.Results("Ct") = e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct
                    Else
                        acr.Results.Add("Ct", e1.AdditionalResults.Mixes.mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' Sample results go into SamplesResults, a flat list with no keys. On NoData erd.Samples
        ' is Nothing and no sample results are added.
        If (erd.Samples IsNot Nothing) Then
            For i = 0 To erd.Samples.Length - 1
                Dim endRes = New EndResult()
                result.SamplesResults.Add(endRes)
                ' The same Res1 mapping as the reagents, read by index from erd.Samples.
                If (erd.Samples(i).Res1 IsNot Nothing) Then
                    Dim enumResult As New EnumTestResult()
                    If (endRes.TestResults.ContainsKey("Res1")) Then
                        enumResult = endRes.TestResults("Res1")
                    Else
                        endRes.TestResults.Add("Res1", enumResult)
                    End If
                    enumResult.ErrorMessage1 = erd.Samples(i).Res1.ErrorMessage1
                    enumResult.ErrorMessage2 = erd.Samples(i).Res1.ErrorMessage2
                    enumResult.IsError = erd.Samples(i).Res1.IsError
                    ' A sample's Res1 can only be Positive, Negative, Controversial or Invalid,
                    ' set by CalculateSampleResult; the other members of the chain are never hit
                    ' for samples.
                    If (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Positive) Then
                        enumResult.Result = "Positive"
                    ElseIf (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Negative) Then
                        enumResult.Result = "Negative"
                    ElseIf (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Controversial) Then
                        enumResult.Result = "Controversial"
                    ElseIf (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Invalid) Then
                        enumResult.Result = "Invalid"
                    ElseIf (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Ok) Then
                        enumResult.Result = "Ok"
                    ElseIf (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Error_Failure) Then
                        enumResult.Result = "Error_Failure"
                    ElseIf (erd.Samples(i).Res1.Result = Calculator.Res1AvailableValues.Error_Contamination) Then
                        enumResult.Result = "Error_Contamination"
                    End If
                End If
                ' Each sample reports its filtered mix1 Green and Yellow Ct, with 0 for any
                ' channel the sample lacked.
                Dim amr = New AdditionalResultForMix()
                endRes.AdditionalMixResults.Add("mix1", amr)
                Dim acr As AdditionalResultForChannel = New AdditionalResultForChannel()
                amr.ChannelResults.Add("Green", acr)
                If (acr.Results.ContainsKey("Ct")) Then
                    acr.Results("Ct") = erd.Samples(i).AdditionalResults.Mixes.mix1.Channels.Green.Ct
                Else
                    acr.Results.Add("Ct", erd.Samples(i).AdditionalResults.Mixes.mix1.Channels.Green.Ct)
                End If
                acr = New AdditionalResultForChannel()
                amr.ChannelResults.Add("Yellow", acr)
                If (acr.Results.ContainsKey("Ct")) Then
                    acr.Results("Ct") = erd.Samples(i).AdditionalResults.Mixes.mix1.Channels.Yellow.Ct
                Else
                    acr.Results.Add("Ct", erd.Samples(i).AdditionalResults.Mixes.mix1.Channels.Yellow.Ct)
                End If
            Next
        End If
        ' Nothing from the source or processed sets reaches the returned context; only the
        ' filtered Ct values and the verdicts do.
        Return result
    End Function

    ''' <summary>
    '''Основная функция расчета этапа 2.
    '''</summary>
    '''<param name="SerieValues">Параметры серии.</param>
    '''<param name="SrcRunResults">Измеренные сигналы в каналах всех лунок с образцами и контролями.</param>
    '''<param name="ProcessedRunResults">Сигналы после вычитания оптического шума и обработки (Browline, цифровая задержка) в каналах
    ''' всех лунок с образцами и контролями.</param>
    '''<param name="FilteredRunResults">Значения Ct (пересчитанные) в каналах всех лунок с образцами и контролями.
    ''' Сюда по ссылке передаются измененные значения Ct для лунок с образцами,
    '''для которых Ct ниже определенного пользователем значения считается равным бесконечности.</param>
    '''<returns>Класс, содержащий результаты расчета заболеваний для лунок с образцами и значения Threshold
    ''' и положительность/отрицательность пробы для лунок с контролями.</returns>
    Public Overloads Function ExecuteCalculate(SerieValues As SerieData, SrcRunResults As RunResultsData, ProcessedRunResults As RunResultsData, FilteredRunResults As RunResultsData) As EndResultsData
        '1 Обнуляем Ct ниже пользовательского порога.
        FilterCt(FilteredRunResults, SerieValues)

        '2 Вычисляем результаты.
        Dim result As New EndResultsData()
        ' At this point FilterCt has already rewritten every Ct at or under its MinCtParam limit
        ' to infinity, so every check below sees those channels as having no Ct. The status starts
        ' as Completed and changes only to NoData.
        result.RunStatus = E_RunStatus.Completed
        ' anyCtDetermined becomes True when at least one channel in any reagent group or sample
        ' still has a finite Ct. Example: with MinCtParam Green=40, if every finite Ct in the run
        ' sits on channels named Green and is at most 40, all become infinity and the run is
        ' reported as NoData.
        Dim anyCtDetermined = False
        ' Or evaluates both sides, so every reagent group is checked even after one returns True.
        ' A Nothing group returns False.
        anyCtDetermined = anyCtDetermined Or CheckCtForNotNull(FilteredRunResults.Reagents.Kminus)
        anyCtDetermined = anyCtDetermined Or CheckCtForNotNull(FilteredRunResults.Reagents.Kplus)
        anyCtDetermined = anyCtDetermined Or CheckCtForNotNull(FilteredRunResults.Reagents.OK)
        anyCtDetermined = anyCtDetermined Or CheckCtForNotNull(FilteredRunResults.Reagents.ICplus)
        Dim sampleIndex = 0
        ' The sample scan stops as soon as a finite Ct has been found, whether in a reagent group
        ' or an earlier sample. An empty Samples array skips the loop.
        While (sampleIndex < FilteredRunResults.Samples.Length And anyCtDetermined = False)
            anyCtDetermined = anyCtDetermined Or CheckCtForNotNull(FilteredRunResults.Samples(sampleIndex))
            sampleIndex = sampleIndex + 1
        End While
        ' On NoData the result's reagent arrays and Samples stay Nothing. This is how Calculate
        ' knows to report no per-well results.
        If (anyCtDetermined = False) Then
            result.RunStatus = E_RunStatus.NoData
            result.RunComment1 = SerieValues.NoDataErrorMessageEng
            result.RunComment2 = SerieValues.NoDataErrorMessageRus
        Else
            ' Kminus rule: any determined Ct on a VKO channel, or on a channel with a
            ' TestDetecting value, marks the entry and adds that channel's bindings. Channels that
            ' are neither are ignored. Both flags lead to Error_Contamination with IsError True.
            If (FilteredRunResults.Reagents.Kminus IsNot Nothing) Then
                ReDim result.Reagents.Kminus(FilteredRunResults.Reagents.Kminus.Length - 1)
                For i = 0 To FilteredRunResults.Reagents.Kminus.Length - 1
                    Dim isContamination = False
                    Dim isFailure = False
                    ' Both comment builders start with an opening bracket. AppendChannelBinding
                    ' relies on that length of 1 to tell when no channel has been written yet.
                    Dim errComment1 = New Text.StringBuilder("(")
                    Dim errComment2 = New Text.StringBuilder("(")
                    ' isDefineChannel is declared outside the loops but cleared for every channel,
                    ' so a mark from one channel never carries over to the next.
                    Dim isDefineChannel As Boolean
                    ' Every point and every channel of the entry is visited, and Nothing points or
                    ' channels are skipped.
                    For Each point In FilteredRunResults.Reagents.Kminus(i).All.Values
                        If (point IsNot Nothing) Then
                            For Each channel In point.All.Values
                                If (channel IsNot Nothing) Then
                                    isDefineChannel = False
                                    If (IsCtDetermined(channel.Ct)) Then
                                        If (channel.Info.IsVko) Then
                                            isDefineChannel = True
                                            isFailure = True
                                        Else
                                            If (Not String.IsNullOrEmpty(channel.Info.TestDetecting)) Then
                                                isDefineChannel = True
                                                isContamination = True
                                            End If
                                        End If
                                    End If
                                    ' A marked channel writes both of its bindings with the
                                    ' FailurePos suffix. Example: two marked channels with
                                    ' ChannelBinding1 values A and B and FailurePos + make the
                                    ' first comment (A+, B+) once the closing bracket is added.
                                    If (isDefineChannel) Then
                                        If (channel.Info.IsVko) Then
                                            isFailure = True
                                        Else
                                            If (Not String.IsNullOrEmpty(channel.Info.TestDetecting)) Then
                                                isContamination = True
                                            End If
                                        End If
                                        AppendChannelBinding(errComment1, channel.Info.ChannelBinding1, SerieValues.FailurePos)
                                        AppendChannelBinding(errComment2, channel.Info.ChannelBinding2, SerieValues.FailurePos)
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Every flag is set only together with isDefineChannel, so a marked entry
                    ' always has at least one binding between the brackets. An unmarked entry
                    ' takes the Ok branch, so a bare () is never stored.
                    errComment1.Append(")")
                    errComment2.Append(")")
                    If (isContamination) Then
                        result.Reagents.Kminus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(i), Res1AvailableValues.Error_Contamination, True, errComment1.ToString(), errComment2.ToString())
                    Else
                        If (isFailure) Then
                            'результат контрольного образца K-  не соответствует условию годности образца K- -> все пробы в серии не годные.
                            result.Reagents.Kminus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(i), Res1AvailableValues.Error_Contamination, True, errComment1.ToString(), errComment2.ToString())
                        Else
                            ' An entry with no marked channel is Ok with IsError False and empty
                            ' messages.
                            result.Reagents.Kminus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(i), Res1AvailableValues.Ok, False, "", "")
                        End If
                    End If
                Next
            End If
            ' OK rule. A VKO channel with no Ct, or with a Ct above CtMaxVKO, sets isFailure.
            ' Any determined Ct on a channel assigned to a test sets isContamination.
            If (FilteredRunResults.Reagents.OK IsNot Nothing) Then
                ' Each OK entry gets its own builders and flags, so one entry's channels never
                ' affect another entry's verdict.
                ReDim result.Reagents.OK(FilteredRunResults.Reagents.OK.Length - 1)
                For i = 0 To FilteredRunResults.Reagents.OK.Length - 1
                    Dim errComment1 = New Text.StringBuilder("(")
                    Dim errComment2 = New Text.StringBuilder("(")
                    Dim isContamination = False
                    Dim isFailure = False
                    For Each point In FilteredRunResults.Reagents.OK(i).All.Values
                        If (point IsNot Nothing) Then
                            For Each channel In point.All.Values
                                If (channel IsNot Nothing) Then
                                    Dim isDefineChannel = False
                                    If (channel.Info.IsVko) Then
                                        ' As with IC+, AboveMax treats a missing VKO Ct as a
                                        ' failure. Example with CtMaxVKO 30: Ct 31 or a missing
                                        ' Ct flags the well, while Ct 30 does not.
                                        If ((GetCtState(channel.Ct, SerieValues.CtMaxVKO, SerieValues.CtMaxVKO) And CtState.AboveMax) <> 0) Then
                                            isDefineChannel = True
                                            isFailure = True
                                        End If
                                    Else
                                        ' A non-VKO channel counts only if it carries a
                                        ' TestDetecting value; a determined Ct there marks
                                        ' contamination.
                                        If (Not String.IsNullOrEmpty(channel.Info.TestDetecting)) Then
                                            If (IsCtDetermined(channel.Ct)) Then
                                                isContamination = True
                                                isDefineChannel = True
                                            End If
                                        End If
                                    End If
                                    ' In the OK rule both kinds of marked channel get the
                                    ' FailurePos suffix. The list is kept only when contamination
                                    ' is present; a failure-only entry uses the BminusVKO comment
                                    ' instead.
                                    If (isDefineChannel) Then
                                        AppendChannelBinding(errComment1, channel.Info.ChannelBinding1, SerieValues.FailurePos)
                                        AppendChannelBinding(errComment2, channel.Info.ChannelBinding2, SerieValues.FailurePos)
                                    End If
                                End If
                            Next
                        End If
                    Next
                    errComment1.Append(")")
                    errComment2.Append(")")
                    ' Contamination outranks a late VKO here. An entry with both is
                    ' Error_Contamination, and its bracket list also names the VKO channel.
                    If (isContamination) Then
                        result.Reagents.OK(i) = CreateReagentEndResult(FilteredRunResults.Reagents.OK(i), Res1AvailableValues.Error_Contamination, True, errComment1.ToString(), errComment2.ToString())
                    Else
                        If (isFailure) Then
                            ' A late or missing VKO alone does not fail the OK well. It stays
                            ' Ok with IsError False and carries the series comment in brackets, for
                            ' example "(text)", in place of the channel list.
                            result.Reagents.OK(i) = CreateReagentEndResult(FilteredRunResults.Reagents.OK(i), Res1AvailableValues.Ok, False, String.Format("({0})", SerieValues.BminusVKOCommentEng), String.Format("({0})", SerieValues.BminusVKOCommentRus))
                        Else
                            ' An OK entry with no marked channel is Ok with empty messages.
                            result.Reagents.OK(i) = CreateReagentEndResult(FilteredRunResults.Reagents.OK(i), Res1AvailableValues.Ok, False, "", "")
                        End If
                    End If
                Next
            End If
            ' The Kplus rule turns the VKO check around: a determined VKO Ct marks contamination,
            ' while the Res1 channel must show a Ct at or below CtMaxKplus_Res1. Example with
            ' CtMaxKplus_Res1 35: a Res1 Ct of 34 or 35 passes, while 36 or no Ct sets isFailure.
            If (FilteredRunResults.Reagents.Kplus IsNot Nothing) Then
                ReDim result.Reagents.Kplus(FilteredRunResults.Reagents.Kplus.Length - 1)
                For i = 0 To FilteredRunResults.Reagents.Kplus.Length - 1
                    Dim errComment1 = New Text.StringBuilder("(")
                    Dim errComment2 = New Text.StringBuilder("(")
                    Dim isContamination = False
                    Dim isFailure = False
                    For Each point In FilteredRunResults.Reagents.Kplus(i).All.Values
                        If (point IsNot Nothing) Then
                            For Each channel In point.All.Values
                                If (channel IsNot Nothing) Then
                                    Dim isDefineChannel = False
                                    If (channel.Info.IsVko) Then
                                        If (IsCtDetermined(channel.Ct)) Then
                                            isContamination = True
                                            isDefineChannel = True
                                        End If
                                    Else
                                        ' Only channels whose TestDetecting is exactly Res1 are
                                        ' checked. Other non-VKO test channels do not affect a
                                        ' Kplus entry.
                                        If (Not String.IsNullOrEmpty(channel.Info.TestDetecting)) Then
                                            'K+
                                            If (channel.Info.TestDetecting = "Res1") Then
                                                ' The same limit is passed as both bounds, so only
                                                ' High or NotDetermined can match AboveMax.
                                                If ((GetCtState(channel.Ct, SerieValues.CtMaxKplus_Res1, SerieValues.CtMaxKplus_Res1) And CtState.AboveMax) <> 0) Then
                                                    isFailure = True
                                                    isDefineChannel = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The suffix depends on the channel kind: VKO channels get
                                    ' FailurePos, and Res1 channels get FailureNeg.
                                    If (isDefineChannel) Then
                                        If (channel.Info.IsVko) Then
                                            AppendChannelBinding(errComment1, channel.Info.ChannelBinding1, SerieValues.FailurePos)
                                            AppendChannelBinding(errComment2, channel.Info.ChannelBinding2, SerieValues.FailurePos)
                                        Else
                                            AppendChannelBinding(errComment1, channel.Info.ChannelBinding1, SerieValues.FailureNeg)
                                            AppendChannelBinding(errComment2, channel.Info.ChannelBinding2, SerieValues.FailureNeg)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    errComment1.Append(")")
                    errComment2.Append(")")

                    'если хоть одна из ВКО в серии положительная(крест), то фиксируем это как Результат контрольного образца K+ не соответствует условию: 
                    If (isFailure) Then
                        ' For Kplus, failure outranks contamination. An entry with both flags is
                        ' Error_Failure, and its bracket list still names the VKO channel.
                        If (isContamination) Then
                            result.Reagents.Kplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(i), Res1AvailableValues.Error_Failure, True, errComment1.ToString(), errComment2.ToString())
                        Else
                            result.Reagents.Kplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(i), Res1AvailableValues.Error_Failure, True, errComment1.ToString(), errComment2.ToString())
                        End If
                    Else
                        If (isContamination) Then
                            ' Contamination alone gives Error_Contamination, listing only the VKO
                            ' channels with FailurePos.
                            result.Reagents.Kplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(i), Res1AvailableValues.Error_Contamination, True, errComment1.ToString(), errComment2.ToString())
                        Else
                            ' A Kplus entry passes only when no VKO Ct is determined and every
                            ' Res1 channel is within CtMaxKplus_Res1.
                            result.Reagents.Kplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(i), Res1AvailableValues.Ok, False, "", "")
                        End If
                    End If
                Next
            End If
            ' The ICplus rule swaps the Kplus roles: the VKO channel must show a Ct at or below
            ' CtMaxICplus, and any determined Ct on a test channel marks contamination. Example
            ' with CtMaxICplus 32: a VKO Ct of 30 passes, while 33 or no Ct sets isFailure.
            If (FilteredRunResults.Reagents.ICplus IsNot Nothing) Then
                ReDim result.Reagents.ICplus(FilteredRunResults.Reagents.ICplus.Length - 1)
                For i = 0 To FilteredRunResults.Reagents.ICplus.Length - 1
                    Dim errComment1 = New Text.StringBuilder("(")
                    Dim errComment2 = New Text.StringBuilder("(")
                    Dim isContamination = False
                    Dim isFailure = False
                    For Each point In FilteredRunResults.Reagents.ICplus(i).All.Values
                        If (point IsNot Nothing) Then
                            For Each channel In point.All.Values
                                If (channel IsNot Nothing) Then
                                    Dim isDefineChannel = False
                                    If (channel.Info.IsVko) Then
                                        If ((GetCtState(channel.Ct, SerieValues.CtMaxICplus, SerieValues.CtMaxICplus) And CtState.AboveMax) <> 0) Then
                                            isFailure = True
                                            isDefineChannel = True
                                        End If
                                    Else
                                        If (Not String.IsNullOrEmpty(channel.Info.TestDetecting)) Then
                                            If (IsCtDetermined(channel.Ct)) Then
                                                isContamination = True
                                                isDefineChannel = True
                                            End If
                                        End If
                                    End If
                                    ' Here VKO channels get FailureNeg and test channels get
                                    ' FailurePos, the reverse of the Kplus suffixes.
                                    If (isDefineChannel) Then
                                        If (channel.Info.IsVko) Then
                                            AppendChannelBinding(errComment1, channel.Info.ChannelBinding1, SerieValues.FailureNeg)
                                            AppendChannelBinding(errComment2, channel.Info.ChannelBinding2, SerieValues.FailureNeg)
                                        Else
                                            AppendChannelBinding(errComment1, channel.Info.ChannelBinding1, SerieValues.FailurePos)
                                            AppendChannelBinding(errComment2, channel.Info.ChannelBinding2, SerieValues.FailurePos)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    errComment1.Append(")")
                    errComment2.Append(")")

                    'если хоть одна из ВКО в серии отрицательная(крест), то фиксируем это как Результат контрольного образца IC+ не соответствует условию: 
                    If (isContamination) Then
                        ' For ICplus, contamination outranks failure, the opposite order to Kplus.
                        result.Reagents.ICplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.ICplus(i), Res1AvailableValues.Error_Contamination, True, errComment1.ToString(), errComment2.ToString())
                    Else
                        If (isFailure) Then
                            ' A missing or late VKO alone makes the ICplus entry Error_Failure
                            ' with IsError True.
                            result.Reagents.ICplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.ICplus(i), Res1AvailableValues.Error_Failure, True, errComment1.ToString(), errComment2.ToString())
                        Else
                            result.Reagents.ICplus(i) = CreateReagentEndResult(FilteredRunResults.Reagents.ICplus(i), Res1AvailableValues.Ok, False, "", "")
                        End If
                    End If
                Next
            End If
            ' Samples are graded in order into an array of the same length as the filtered
            ' samples. The reagent verdicts above do not change RunStatus or any sample verdict.
            ReDim result.Samples(FilteredRunResults.Samples.Length - 1)
            For i = 0 To FilteredRunResults.Samples.Length - 1
                ' CreateEndResult first copies the filtered Ct values into AdditionalResults;
                ' CalculateSampleResult then sets Res1 on that same object.
                result.Samples(i) = CreateEndResult(FilteredRunResults.Samples(i))
                ' CalculateSampleResult receives the filtered sample, so a Ct cut by MinCtParam
                ' counts as no Ct in its checks.
                CalculateSampleResult(result.Samples(i), FilteredRunResults.Samples(i), SerieValues)
            Next
        End If
        ' On NoData only RunStatus and the two run comments carry information.
        Return result
    End Function


    ''' <summary>
    ''' A Ct counts as determined when it is a finite number. FilterCt uses positive infinity as its
    ''' marker for a cut value, so such a value fails this test. Zero and negative values pass.
    ''' </summary>
    Private Shared Function IsCtDetermined(ct As Double) As Boolean
        Return Not (Double.IsInfinity(ct) OrElse Double.IsNaN(ct))
    End Function

    ''' <summary>
    ''' Bit flags describing where a Ct falls. GetCtState always returns one of the four single-bit
    ''' values, and callers test it against a combined mask with And. Example: High And AboveMax
    ''' gives High, which is nonzero, so the check fires; Low And AboveMax gives 0.
    ''' </summary>
    Private Enum CtState
        Undefined = 0
        NotDetermined = &H1
        High = &H2
        Mid = &H4
        Low = &H8
        ''' <summary>
        ''' The combined masks are unions of the single bits. Determined is &amp;HE and AboveMax is
        ''' &amp;H3, so AboveMax matches both a missing Ct and a Ct above the upper limit.
        ''' </summary>
        Determined = High Or Mid Or Low
        BelowMax = Mid Or Low
        HighOrMid = High Or Mid
        AboveMin = NotDetermined Or High Or Mid
        AboveMax = NotDetermined Or High
        Any = NotDetermined Or High Or Mid Or Low
    End Enum


    ''' <summary>
    ''' Ranks ct against two cut-offs, each inclusive at its upper end. Example with ctmin 20 and
    ''' ctmax 35: 18 and 20 are Low, 20.5 and 35 are Mid, 36 is High, and infinity or NaN is
    ''' NotDetermined. Callers that pass one value as both limits get only Low, High or
    ''' NotDetermined, never Mid. If ctmin exceeds ctmax, Mid cannot occur either.
    ''' </summary>
    Private Shared Function GetCtState(ct As Double, ctmin As Double, ctmax As Double) As CtState
        Dim result As CtState = CtState.Undefined
        If (Not IsCtDetermined(ct)) Then
            result = CtState.NotDetermined
        Else
            If (ct <= ctmin) Then
                result = CtState.Low
            Else
                If (ct <= ctmax) Then
                    result = CtState.Mid
                Else
                    result = CtState.High
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    '''Обнуляет Ct ниже минимального значения, заданного пользователем.
    '''</summary>
    '''<param name="repeatsMeasureData">Значения сигналов флуоресценции в каналах и точек анализа лунки с повторами.</param>
    '''<param name="minCt">Значения Ct, ниже которых значение Ct принимается равным бесконечности.</param>
    '''<returns>Признак того, что хотя бы одно значение Ct было изменено. Возвращаемое значение !!!сомнительное!!!</returns>
    Private Shared Function FilterCt(ByVal repeatsMeasureData As MeasureData(), minCt As Dictionary(Of String, Double)) As Boolean
        ' Applies the single-well overload to each repeat, and a Nothing array returns False. Or,
        ' unlike OrElse, keeps processing every repeat after the first change, so no well is left
        ' unfiltered.
        Dim result = False
        If (repeatsMeasureData IsNot Nothing) Then
            For Each repeatData In repeatsMeasureData
                result = result Or FilterCt(repeatData, minCt)
            Next
        End If
        Return result
    End Function

    ''' <summary>
    '''Обнуляет Ct ниже минимального значения, заданного пользователем.
    '''</summary>
    '''<param name="wellMeasureData">Значения сигналов флуоресценции в каналах и точек анализа лунки.</param>
    '''<param name="minCt">Значения Ct, ниже которых значение Ct принимается равным бесконечности.</param>
    '''<returns>Признак того, что хотя бы одно значение Ct было изменено. Возвращаемое значение !!!сомнительное!!!</returns>
    Private Shared Function FilterCt(ByVal wellMeasureData As MeasureData, minCt As Dictionary(Of String, Double)) As Boolean
        ' Rewrites a channel's Ct to positive infinity when it is finite and at or below the limit
        ' stored under the channel's Info.Name. Example with a limit of 15 for that name: Ct 14 or
        ' 15 becomes infinity, and Ct 15.1 stays. Channels whose name has no limit are left as
        ' they are.
        Dim result = False
        ' The ChannelData objects are changed in place. The change is therefore also visible
        ' through the Yellow and Green fields of the same PointData, which refer to the same
        ' objects.
        For Each point In wellMeasureData.All.Values
            If (point IsNot Nothing) Then
                For Each channel In point.All.Values
                    If (channel IsNot Nothing) Then
                        ' IsCtDetermined is tested first, so a Ct that is already infinite is
                        ' neither compared nor counted as a change.
                        If (IsCtDetermined(channel.Ct) AndAlso minCt.ContainsKey(channel.Info.Name) AndAlso channel.Ct <= minCt(channel.Info.Name)) Then
                            channel.Ct = Double.PositiveInfinity
                            result = True
                        End If
                    End If
                Next
            End If
        Next
        Return result
    End Function

    ''' <summary>
    '''Копирует значения Ct из обработанных кривых (после обработки) в пересчитанные значения, если самое
    ''' малое из значений Ct ниже минимального значения, заданного пользователем.
    '''</summary>
    '''<param name="FilteredRunResults">Значения Ct в каналах и точек анализа всех лунок со смесью и образцами.</param>
    '''<param name="SerieValues">Параметры серии.</param>
    '''<returns>Признак того, что хотя бы одно значение Ct было изменено. Возвращаемое значение !!!сомнительное!!!</returns>
    Private Shared Function FilterCt(ByVal FilteredRunResults As RunResultsData, SerieValues As SerieData) As Boolean
        ' A missing or empty MinCtParam means no filtering and a False result.
        If (SerieValues.MinCtParam Is Nothing OrElse 0 = SerieValues.MinCtParam.Length) Then
            Return False
        End If

        ' Parses text made of name=value pairs separated by semicolons, trimming the spaces around
        ' each name and value. Example: "Green=15; Yellow = 12" gives Green 15 and Yellow 12. A
        ' part without exactly one = or with an empty side is skipped, which covers a trailing
        ' semicolon.
        Dim forCut = New Dictionary(Of String, Double)()
        Dim parts = SerieValues.MinCtParam.Split(New Char() {";"c})
        For Each part In parts
            Dim fields = part.Split(New Char() {"="c})
            If (2 = fields.Length) Then
                Dim channel = fields(0).Trim()
                Dim valstr = fields(1).Trim()
                If (channel.Length > 0 AndAlso valstr.Length > 0) Then
                    ' Double.Parse follows the current culture and throws on text it cannot read.
                    ' A name given twice makes Dictionary.Add throw ArgumentException.
                    forCut.Add(channel, Double.Parse(valstr))
                End If
            End If
        Next

        ' Text with no usable pair means there is nothing to filter.
        If (0 = forCut.Count) Then
            Return False
        End If
        Dim result = False
        ' Reflection over the public fields of ReagentsData reaches every MeasureData array field,
        ' so a reagent group added to that class is filtered with no change here. Fields of other
        ' types, or fields holding Nothing, fail the TryCast and are skipped.
        Dim reagentFields As System.Reflection.FieldInfo() = FilteredRunResults.Reagents.GetType().GetFields()
        For Each finfo In reagentFields
            Dim mdarray = TryCast(finfo.GetValue(FilteredRunResults.Reagents), MeasureData())
            If (mdarray IsNot Nothing) Then
                result = result Or FilterCt(mdarray, forCut)
            End If
        Next
        ' Samples must not be Nothing here. Calculate always sizes the array, possibly to zero
        ' length, before this runs.
        For Each mdata In FilteredRunResults.Samples
            result = result Or FilterCt(mdata, forCut)
        Next
        Return result
    End Function

    ''' <summary>
    '''Проверяет на заполненность значения Ct в каналах лунки.
    '''</summary>
    '''<param name="repeatsMeasureData">Значения фоновой флуоресценции в каналах всех точек анализа лунки с повторами.</param>
    '''<returns>Признак того, что хотя бы одно значение Ct было определено. Возвращаемое значение !!!сомнительное!!!</returns>
    Public Function CheckCtForNotNull(ByVal repeatsMeasureData As MeasureData()) As Boolean
        ' Nothing means the group is absent and contributes no Ct.
        If (repeatsMeasureData Is Nothing) Then
            Return False
        End If
        ' Returns True on the first repeat that holds a finite Ct, without checking the rest.
        For Each repeatData In repeatsMeasureData
            If (CheckCtForNotNull(repeatData)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    '''Проверяет на заполненность значения Ct в каналах лунки.
    '''</summary>
    '''<param name="measureData">Значения фоновой флуоресценции в каналах всех лунок.</param>
    '''<returns>Признак того, что хотя бы одно значение Ct было определено. Возвращаемое значение !!!сомнительное!!!</returns>
    Public Function CheckCtForNotNull(ByVal measureData As MeasureData) As Boolean
        ' Returns True at the first finite Ct in any channel of any point. A well with no points,
        ' or with only infinite or NaN Cts, returns False. A Ct of 0, which a channel keeps when
        ' the context sent no Ct, counts as finite.
        For Each point In measureData.All.Values
            If (point IsNot Nothing) Then
                For Each channel In point.All.Values
                    If (channel IsNot Nothing) Then
                        If (IsCtDetermined(channel.Ct)) Then
                            Return True
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Holder for series parameters filled by Calculate from SerieValues. Each Eng string goes to
    ''' the first message or comment slot and its Rus partner to the second. The Double fields are
    ''' Ct cut-offs read through GetCtState.
    ''' </summary>
    Public Class SerieData
        Public SampleVKOCommentEng As String
        Public SampleReorderCommentRus As String
        Public SampleVKOCommentRus As String
        Public BminusVKOCommentEng As String
        Public NoDataErrorMessageEng As String
        Public NoDataErrorMessageRus As String
        Public SampleReorderCommentEng As String
        Public BminusVKOCommentRus As String
        Public CtMax_Res1 As Double
        Public FailureNeg As String
        Public FailurePos As String
        ''' <summary>
        ''' CtMin_Res1 and CtMax_Res1 split a sample's Res1 Ct into Positive (at or below the min),
        ''' Controversial (above the min up to the max) and Negative (above the max, or no Ct).
        ''' </summary>
        Public CtMin_Res1 As Double
        Public CtMaxKplus_Res1 As Double
        Public CtMaxVKO As Double
        Public CtMaxICplus As Double
        Public CtMaxNCE As Double
        Public MinCtParam As String
    End Class

    ''' <summary>
    ''' One channel of one point. FilterCt replaces Ct in place. Info must be set before grading,
    ''' because every rule reads it.
    ''' </summary>
    Public Class ChannelData
        Public Info As CalculationLib.ChannelInfo
        Public Ct As Double
        Public FluorescenceValues() As Double
    End Class

    ''' <summary>
    ''' Wraps a channel dictionary keyed Yellow and Green. The constructor copies those two entries
    ''' into fields once. All returns the stored dictionary itself, so the grading loops, FilterCt
    ''' and the fields all work on the same ChannelData objects.
    ''' </summary>
    Public Class PointData
        Public MixName As String
        Public Yellow As ChannelData
        Public Green As ChannelData
        Private _channels As Dictionary(Of String, ChannelData)
        Public Sub New(channels As Dictionary(Of String, ChannelData))
            _channels = channels
            ' A missing key leaves the matching field Nothing; entries added to the dictionary
            ' later do not update the fields.
            If (_channels.ContainsKey("Yellow")) Then
                Yellow = _channels.Item("Yellow")
            End If
            If (_channels.ContainsKey("Green")) Then
                Green = _channels.Item("Green")
            End If
        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, ChannelData)
            Get
                Return _channels
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern one level up: a dictionary of points keyed by mix name, with mix1 copied into a
    ''' field at construction.
    ''' </summary>
    Public Class MeasureData
        Public mix1 As PointData
        Private _mixes As Dictionary(Of String, PointData)
        Public Sub New(mixes As Dictionary(Of String, PointData))
            _mixes = mixes
            If (_mixes.ContainsKey("mix1")) Then
                mix1 = _mixes.Item("mix1")
            End If
        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, PointData)
            Get
                ' All hands out the stored dictionary, so every caller enumerates the same
                ' PointData objects.
                Return _mixes
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A MeasureData for a sample well, with the per-sample fields that Calculate copies from the
    ''' context.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits MeasureData

        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As CalculationLib.E_Sex

        Public Sub New(mixesDict As Dictionary(Of String, PointData))
            MyBase.New(mixesDict)
        End Sub
    End Class

    ''' <summary>
    ''' A field left Nothing marks a group that is absent from the context. FilterCt finds these
    ''' fields by reflection, so each must stay a public MeasureData array field.
    ''' </summary>
    Public Class ReagentsData
        Public Kminus() As MeasureData
        Public Kplus() As MeasureData
        Public OK() As MeasureData
        Public ICplus() As MeasureData
    End Class

    Public Class RunDataForChannel
        Public Threashold As Double
    End Class

    Public Class RunData
        Public Green As RunDataForChannel = New RunDataForChannel()
        Public Yellow As RunDataForChannel = New RunDataForChannel()
    End Class

    ''' <summary>
    ''' Reagents and RunValues are created together with the object, while Samples stays Nothing
    ''' until Calculate sizes it.
    ''' </summary>
    Public Class RunResultsData
        Public Samples() As SampleMeasureData
        Public Reagents As ReagentsData = New ReagentsData()
        Public RunValues As RunData = New RunData()
    End Class

    ''' <summary>
    ''' These arrays line up index for index with the matching ReagentsData arrays of the filtered
    ''' set. They stay Nothing on NoData or when a group was absent.
    ''' </summary>
    Public Class ReagentsEndResultsData
        Public Kminus() As EndResultData
        Public Kplus() As EndResultData
        Public OK() As EndResultData
        Public ICplus() As EndResultData
    End Class

    ''' <summary>
    ''' Calculate turns each member into its own name as text, so renaming a member changes the text
    ''' sent out unless that mapping is updated too. Positive has the value 0, so it is what a new
    ''' Res1TestResult holds before any assignment.
    ''' </summary>
    Public Enum Res1AvailableValues
        Positive = 0
        Negative = 1
        Controversial = 2
        Invalid = 3
        Ok = 4
        Error_Failure = 5
        Error_Contamination = 6
    End Enum


    ''' <summary>
    ''' Adds the typed verdict to the library's TestResult, whose IsError and ErrorMessage fields
    ''' SetEndResult fills.
    ''' </summary>
    Public Class Res1TestResult
        Inherits CalculationLib.TestResult

        Public Result As Res1AvailableValues
    End Class

    Public Class SampleChannelForMixAdditionalResultData
        Public Ct As Double
    End Class

    ''' <summary>
    ''' Green and Yellow are created first and then registered in the dictionary, so All(name) and
    ''' the fields refer to the same objects. CreateEndResult writes through All, and Calculate
    ''' reads through the fields.
    ''' </summary>
    Public Class SampleChannelsForMixAdditionalResultData
        Public Green As New SampleChannelForMixAdditionalResultData()
        Public Yellow As New SampleChannelForMixAdditionalResultData()
        Private _channels As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
        Public Sub New()
            _channels = New Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property
    End Class

    Public Class SampleMixAdditionalResultData
        Public Channels As New SampleChannelsForMixAdditionalResultData()
    End Class

    ''' <summary>
    ''' mix1 is registered the same way, so All("mix1") and the mix1 field are one object.
    ''' </summary>
    Public Class SampleMixesAdditionalResultData
        Public mix1 As New SampleMixAdditionalResultData()
        Private _mixes As Dictionary(Of String, SampleMixAdditionalResultData)
        Public Sub New()
            _mixes = New Dictionary(Of String, SampleMixAdditionalResultData)()
            _mixes.Add("mix1", mix1)
        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    Public Class SampleAdditionalResultData
        Public Mixes As New SampleMixesAdditionalResultData()
    End Class

    ''' <summary>
    ''' EndResultData builds Res1 and the whole mix1, Green and Yellow tree up front, so every
    ''' result has both Ct slots, each 0 until written.
    ''' </summary>
    Public Class EndResultData
        Public Res1 As New Res1TestResult()
        Public AdditionalResults As New SampleAdditionalResultData()
    End Class

    ''' <summary>
    ''' RunStatus starts as the enum's zero value until ExecuteCalculate sets Completed or NoData.
    ''' </summary>
    Public Class EndResultsData
        Public Samples() As EndResultData
        Public Reagents As New ReagentsEndResultsData()
        Public RunStatus As CalculationLib.E_RunStatus = New CalculationLib.E_RunStatus()
        Public RunComment1 As String
        Public RunComment2 As String
    End Class

    ''' <summary>
    ''' Members take the values 0 upward in this order. Calculate matches incoming text against
    ''' these names, so renaming a member breaks that mapping unless the text comparisons change
    ''' with it.
    ''' </summary>
    Public Enum E_Biomaterials
        NotDetermined
        Alveolarwash
        Aspirate
        Tissue
        Smear
        Sputum
        Other
        Lavage
        Culture
    End Enum

    ''' <summary>
    '''Расчет результатов для всех лунок с образцами по принятой модели.
    '''</summary>
    '''<param name="sampleResult">Результат расчета вычисляется для этого образца.</param>
    '''<param name="measureValues">Значения сигналов флуоресценции в каналах и точек анализа лунки с образцом.</param>
    '''<param name="serieValues">Параметры серии.</param>
    Public Sub CalculateSampleResult(ByRef sampleResult As EndResultData, measureValues As MeasureData, serieValues As SerieData)
        ' isValid becomes True when the sample shows that amplification worked in the well. That
        ' means either its VKO Ct is at or below CtMaxVKO, or its Res1 channel is Positive.
        ' Without either, the sample ends Invalid.
        Dim isValid = False

        ' для всех каналов точки/лунки
        For Each point In measureValues.All.Values
            ' Points that are Nothing are skipped, and every channel of each remaining point is
            ' read.
            If (point IsNot Nothing) Then
                For Each channel In point.All.Values
                    If (channel.Info.IsVko) Then
                        ' With CtMaxVKO passed as both limits, Low covers every finite Ct up to
                        ' CtMaxVKO. Example with CtMaxVKO 30: Ct 29 or 30 makes the sample valid,
                        ' while 31 or no Ct leaves validity to the Res1 channel.
                        If ((GetCtState(channel.Ct, serieValues.CtMaxVKO, serieValues.CtMaxVKO) And CtState.Low) <> 0) Then
                            isValid = True
                        End If
                    Else
                        If (Not String.IsNullOrEmpty(channel.Info.TestDetecting)) Then
                            ' Only channels whose TestDetecting is exactly Res1 set the verdict;
                            ' if a well had several such channels, the last one visited decides.
                            If (channel.Info.TestDetecting = "Res1") Then
                                ' Example with CtMin_Res1 25 and CtMax_Res1 38: Ct 22 is Positive
                                ' and alone makes the sample valid. Ct 30 is Controversial with
                                ' the reorder comments, and Ct 40 or no Ct is Negative.
                                Dim state = GetCtState(channel.Ct, serieValues.CtMin_Res1, serieValues.CtMax_Res1)
                                If (0 <> (state And CtState.Low)) Then
                                    isValid = True
                                    sampleResult.Res1.Result = Res1AvailableValues.Positive
                                ElseIf (0 <> (state And CtState.Mid)) Then
                                    ' Controversial does not make the sample valid. Without a
                                    ' passing VKO it is overwritten by Invalid below.
                                    sampleResult.Res1.Result = Res1AvailableValues.Controversial
                                    sampleResult.Res1.ErrorMessage1 = serieValues.SampleReorderCommentEng
                                    sampleResult.Res1.ErrorMessage2 = serieValues.SampleReorderCommentRus
                                Else
                                    ' Negative covers both a Ct above CtMax_Res1 and a missing Ct;
                                    ' it leaves the messages as they were.
                                    sampleResult.Res1.Result = Res1AvailableValues.Negative
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' Invalid replaces whatever verdict the Res1 channel produced and sets IsError True with
        ' the SampleVKO comments. Example with CtMaxVKO 30 and CtMax_Res1 38: VKO Ct 33 and Res1
        ' Ct 40 end Invalid, not Negative.
        If (Not isValid) Then
            SetEndResult(sampleResult, Res1AvailableValues.Invalid, True, serieValues.SampleVKOCommentEng, serieValues.SampleVKOCommentRus)
        End If
    End Sub

    ''' <summary>
    ''' Appends the binding followed by the sign, with a comma and space before every entry after
    ''' the first. Example: starting from "(", bindings A and B with sign + give "(A+" and then
    ''' "(A+, B+".
    ''' </summary>
    Public Sub AppendChannelBinding(ByRef errComment As Text.StringBuilder, ByVal channelBinding As String, ByVal sign As String)
        ' A length above 1 means something already follows the opening bracket that every caller
        ' starts with.
        If errComment.Length > 1 Then
            errComment.Append(", ")
        End If
        ' AppendFormat writes a Nothing binding or sign as empty text, so the entry then shows
        ' only the other part.
        errComment.AppendFormat("{0}{1}", channelBinding, sign)
    End Sub

    ''' <summary>
    ''' Copies each channel's Ct into the pre-built AdditionalResults tree and leaves Res1 at its
    ''' defaults. MixName must be mix1 and Info.Name must be Green or Yellow, the only keys that
    ''' tree holds; any other name makes the dictionary lookup throw KeyNotFoundException.
    ''' </summary>
    Public Function CreateEndResult(ByVal MeasureValues As MeasureData) As EndResultData
        Dim erd As New EndResultData()
        For Each point In MeasureValues.All.Values
            If (point IsNot Nothing) Then
                For Each channel In point.All.Values
                    If (channel IsNot Nothing) Then
                        erd.AdditionalResults.Mixes.All(point.MixName).Channels.All(channel.Info.Name).Ct = channel.Ct
                    End If
                Next
            End If
        Next
        Return erd
    End Function

    ''' <summary>
    ''' Shortcut for an Ok verdict with IsError False and Nothing messages.
    ''' </summary>
    Public Function CreateReagentEndResult(ByVal MeasureValues As MeasureData) As EndResultData
        Return CreateReagentEndResult(MeasureValues, Res1AvailableValues.Ok, False, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Builds the Ct tree first and then overwrites all four Res1 fields, so the verdict does not
    ''' depend on the Ct values copied here.
    ''' </summary>
    Public Function CreateReagentEndResult(ByVal MeasureValues As MeasureData, Result1 As Res1AvailableValues, isError As Boolean, message1 As String, message2 As String) As EndResultData
        Dim erd As EndResultData = CreateEndResult(MeasureValues)
        SetEndResult(erd, Result1, isError, message1, message2)

        Return erd
    End Function

    ''' <summary>
    ''' Sets all four Res1 fields together, replacing any earlier verdict and messages; passing
    ''' Nothing for a message sets it to Nothing.
    ''' </summary>
    Public Sub SetEndResult(ByRef resultData As EndResultData, ByVal Result1 As Res1AvailableValues, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String)
        resultData.Res1.IsError = isError
        resultData.Res1.Result = Result1
        resultData.Res1.ErrorMessage1 = message1
        resultData.Res1.ErrorMessage2 = message2
    End Sub
End Class
