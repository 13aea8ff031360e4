''' <summary>
''' Rates wells of one control kind: RateControls builds a fresh context, adds one control per
''' Green/Yellow Ct pair plus an ordinary sample, and returns that kind's results in input order.
''' Each test checks Res1's verdict and the sign lists in both languages, built from the channels'
''' two bindings, with HEX listed before FAM.
''' </summary>
Public Class ControlTests
    Private Shared Function RateControls(kind As String, ParamArray wells As (Double, Double)()) As List(Of EndResult)
        Dim context = NewContext()
        For Each well In wells
            AddControl(context, kind, well.Item1, well.Item2)
        Next
        AddSample(context, 20.0, 25.0)
        Return Rate(context).ReagentResults(kind)
    End Function

    <Fact>
    Sub RatesKminus()
        Dim wells = RateControls("Kminus", (Inf, Inf), (25.0, Inf), (25.0, 25.0))
        AssertRes1("Ok", False, "", "", wells(0))
        AssertRes1("Error_Contamination", True, "(FAM+)", "(Green+)", wells(1))
        AssertRes1("Error_Contamination", True, "(HEX+, FAM+)", "(Yellow+, Green+)", wells(2))
    End Sub

    <Fact>
    Sub RatesKplus()
        ' 32.5 is above CtMaxKplus_Res1 (32), so Green counts as missing, the same as having no
        ' Ct.
        Dim wells = RateControls("Kplus", (25.0, Inf), (Inf, Inf), (32.5, Inf), (25.0, 25.0))
        AssertRes1("Ok", False, "", "", wells(0))
        AssertRes1("Error_Failure", True, "(FAM-)", "(Green-)", wells(1))
        AssertRes1("Error_Failure", True, "(FAM-)", "(Green-)", wells(2))
        AssertRes1("Error_Contamination", True, "(HEX+)", "(Yellow+)", wells(3))
    End Sub

    <Fact>
    Sub RatesOK()
        ' Yellow 31 is above CtMaxVKO (30); like no Yellow Ct at all, it still rates Ok but adds
        ' the BminusVKO comment.
        Dim wells = RateControls("OK", (Inf, 25.0), (Inf, 31.0), (25.0, 25.0), (Inf, Inf))
        AssertRes1("Ok", False, "", "", wells(0))
        AssertRes1("Ok", False, "(BminusVKOComment eng)", "(BminusVKOComment rus)", wells(1))
        AssertRes1("Error_Contamination", True, "(FAM+)", "(Green+)", wells(2))
        AssertRes1("Ok", False, "(BminusVKOComment eng)", "(BminusVKOComment rus)", wells(3))
    End Sub

    <Fact>
    Sub RatesICplus()
        Dim wells = RateControls("ICplus", (Inf, 25.0), (Inf, Inf), (Inf, 30.2), (25.0, 25.0))
        AssertRes1("Ok", False, "", "", wells(0))
        AssertRes1("Error_Failure", True, "(HEX-)", "(Yellow-)", wells(1))
        AssertRes1("Error_Failure", True, "(HEX-)", "(Yellow-)", wells(2))
        AssertRes1("Error_Contamination", True, "(FAM+)", "(Green+)", wells(3))
    End Sub

    <Fact>
    Sub FlagPriorityWhenBothAreSet()
        ' When both channels are flagged, Kplus expects Error_Failure while ICplus and OK expect
        ' Error_Contamination, and each message names both channels.
        AssertRes1("Error_Failure", True, "(HEX+, FAM-)", "(Yellow+, Green-)", RateControls("Kplus", (Inf, 25.0))(0))
        AssertRes1("Error_Contamination", True, "(HEX-, FAM+)", "(Yellow-, Green+)", RateControls("ICplus", (25.0, Inf))(0))
        AssertRes1("Error_Contamination", True, "(HEX+, FAM+)", "(Yellow+, Green+)", RateControls("OK", (25.0, 31.0))(0))
    End Sub
End Class
