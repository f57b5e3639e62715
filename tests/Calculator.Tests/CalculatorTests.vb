''' <summary>
''' Exercises the Calculator plug-in through ICalculator. Each test builds a context with
''' NewContext, adds repeats and samples through AddRepeat and AddSample (both via Measured), calls
''' Run, and then reads either the verdict stored under "Result" or a channel's Ct from the returned
''' EndResults. NewContext sets every text setting to its own name, so each expected message shows
''' which settings were joined and in what order. Each test builds its own context.
''' OnlyTheFilteredValuesDecide is the only test that runs a context twice, changing a sample in
''' between.
''' </summary>
Public Class CalculatorTests
    ''' <summary>
    ''' PositiveInfinity is how a channel says it has no Ct, so None marks a channel that was
    ''' measured but gave no Ct. Passing Nothing to Measured instead leaves the channel out
    ''' entirely.
    ''' </summary>
    Const None As Double = Double.PositiveInfinity

    ' Builds a context as the host hands it in: Mix1 with a Green test channel and an Orange
    ' IsVko channel, and the kit's settings.
    Private Shared Function NewContext() As CalculationContext
        Dim context As New CalculationContext
        context.ChannelsInfo.Add("Mix1", New Dictionary(Of String, ChannelInfo) From {
            {"Green", New ChannelInfo With {.Name = "Green", .TestDetecting = "Test"}},
            {"Orange", New ChannelInfo With {.Name = "Orange", .IsVko = True}}})
        ' The numeric settings are Doubles and act as Ct limits. For example, with CtMinSpec 33
        ' and CtMaxSpec 38, Job7 expects a Green Ct of 33 to be Positive and a Green Ct of 36 to
        ' be Controversial.
        Dim settings As New Dictionary(Of String, Object) From {
            {"CtMinSpec", 33.0}, {"CtMaxSpec", 38.0}, {"CtVKO", 30.0},
            {"CtKplusSpec", 32.0}, {"CtKplusVKO", 31.0}, {"CtBplusSpec", 35.0}, {"CtBplusVKO", 34.0},
            {"UseControlBplus", 1.0}}
        ' Each text setting holds its own name as its value. An expected message such as
        ' "(TestNameEngPos, VkoNameEngPos)" therefore names the settings the plug-in joined, with
        ' English texts going to ErrorMessage1 and Russian texts to ErrorMessage2.
        For Each name In {"TestNameEngPos", "TestNameRusPos", "TestNameEngNeg", "TestNameRusNeg",
                          "VkoNameEngPos", "VkoNameRusPos", "VkoNameEngNeg", "VkoNameRusNeg",
                          "BminusVKOCommentEng", "BminusVKOCommentRus", "SampleReorderCommentEng",
                          "SampleReorderCommentRus", "SampleVKOCommentEng", "SampleVKOCommentRus",
                          "NoDataErrorMessageEng", "NoDataErrorMessageRus"}
            settings.Add(name, name)
        Next
        context.SerieValues = settings
        Return context
    End Function

    ' Fills a repeat or sample with the Green and Orange Cts; a channel given as Nothing is left out.
    Private Shared Function Measured(Of T As {Repeat, New})(ByVal green As Double?, ByVal orange As Double?) As T
        ' A Nothing Ct skips the Add, so the channel key is absent. That differs from a channel
        ' that is present but holds None, and Job8 checks both cases.
        Dim channels As New Dictionary(Of String, Channel)
        If green.HasValue Then channels.Add("Green", New Channel With {.Values = New Dictionary(Of String, Object) From {{"Ct", green.Value}}})
        If orange.HasValue Then channels.Add("Orange", New Channel With {.Values = New Dictionary(Of String, Object) From {{"Ct", orange.Value}}})
        ' The New constraint lets this one helper build both a Repeat and a Sample. The Sample's
        ' own fields keep their defaults, and each item gets a single Mix1 point, the only mix
        ' NewContext describes.
        Dim item As New T
        item.Points.Add("Mix1", New Point With {.Channels = channels})
        Return item
    End Function

    Private Shared Sub AddRepeat(ByVal values As MeasuredValues, ByVal control As String, ByVal green As Double?, ByVal orange As Double?)
        ' A control's list is created on first use, so later calls append repeats in call order.
        ' The tests expect the result lists in that same order.
        If Not values.ReagentValues.ContainsKey(control) Then values.ReagentValues.Add(control, New List(Of Repeat))
        values.ReagentValues(control).Add(Measured(Of Repeat)(green, orange))
    End Sub

    Private Shared Sub AddSample(ByVal values As MeasuredValues, ByVal green As Double?, ByVal orange As Double?)
        values.Samples.Add(Measured(Of Sample)(green, orange))
    End Sub

    Private Shared Function Run(ByVal context As CalculationContext) As ResultContext
        ' The call goes through the interface, as the host's Program does, with a fresh Calculator
        ' for every run.
        Dim calculator As ICalculator = New Calculator.Calculator()
        Return calculator.Calculate(context)
    End Function

    ''' <summary>
    ''' The verdict is read from the "Result" key and narrowed to EnumTestResult. A missing key
    ''' throws KeyNotFoundException, which fails the test.
    ''' </summary>
    Private Shared Function Verdict(ByVal result As EndResult) As EnumTestResult
        Return result.TestResults("Result")
    End Function

    Private Shared Sub AssertVerdict(ByVal result As EndResult, ByVal expected As String, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String)
        Dim v = Verdict(result)
        Assert.Equal(expected, v.Result)
        Assert.Equal(isError, v.IsError)
        Assert.Equal(message1, v.ErrorMessage1)
        Assert.Equal(message2, v.ErrorMessage2)
    End Sub

    ''' <summary>
    ''' The Ct the plug-in reports for a Mix1 channel comes back as Object, so tests compare it with
    ''' a Double or with None.
    ''' </summary>
    Private Shared Function Ct(ByVal result As EndResult, ByVal channel As String) As Object
        Return result.AdditionalMixResults("Mix1").ChannelResults(channel).Results("Ct")
    End Function

    <Fact>
    Public Sub Job1_RunGivesAResultListPerControlPresentAndSamplesInOrder()
        Dim context = NewContext()
        AddRepeat(context.FilteredMeasuredValues, "Kminus", None, None)
        AddRepeat(context.FilteredMeasuredValues, "Kplus", 25.0, 24.0)
        AddSample(context.FilteredMeasuredValues, None, 26.0)
        AddSample(context.FilteredMeasuredValues, 24.0, 26.0)
        ' A control whose list is Nothing counts as absent in every set.
        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            values.ReagentValues.Add("Bminus", Nothing)
        Next

        Dim result = Run(context)

        Assert.Equal(E_RunStatus.Ok, result.RunStatus)
        Assert.Null(result.ErrorMessage1)
        ' The keys are sorted because dictionary order is not asserted, and Bminus is absent
        ' because its list was Nothing. Samples keep input order: the first sample has no Green Ct
        ' and is expected to be Negative.
        Assert.Equal({"Kminus", "Kplus"}, result.ReagentResults.Keys.OrderBy(Function(k) k))
        Assert.Single(result.ReagentResults("Kminus"))
        Assert.Equal({"Negative", "Positive"}, result.SamplesResults.Select(Function(r) Verdict(r).Result))
    End Sub

    <Fact>
    Public Sub Job2_EveryCtInfinityGivesNoDataErrorAndNoResults()
        Dim context = NewContext()
        For Each control In {"Kminus", "Kplus", "Bminus", "Bplus"}
            AddRepeat(context.FilteredMeasuredValues, control, None, None)
        Next
        AddSample(context.FilteredMeasuredValues, None, None)

        Dim result = Run(context)

        ' With no usable Ct anywhere, the status is NoDataError, the messages come from the
        ' NoDataErrorMessage settings, and both result collections stay empty.
        Assert.Equal(E_RunStatus.NoDataError, result.RunStatus)
        Assert.Equal("NoDataErrorMessageEng", result.ErrorMessage1)
        Assert.Equal("NoDataErrorMessageRus", result.ErrorMessage2)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub NoDataCheck_OneUsableCtInAControlOrASampleGivesResults(ByVal inControl As Boolean)
        Dim context = NewContext()
        ' A single usable Orange Ct, in either the Bminus repeat or the sample, is enough to avoid
        ' NoDataError, and then every item gets a result.
        AddRepeat(context.FilteredMeasuredValues, "Bminus", None, If(inControl, 31.0, None))
        AddSample(context.FilteredMeasuredValues, None, If(inControl, None, 26.0))

        Dim result = Run(context)

        Assert.Equal(E_RunStatus.Ok, result.RunStatus)
        Assert.Single(result.ReagentResults("Bminus"))
        Assert.Single(result.SamplesResults)
    End Sub

    <Fact>
    Public Sub Job3_KminusVerdictPerRepeatInOrder()
        Dim context = NewContext()
        AddRepeat(context.FilteredMeasuredValues, "Kminus", 30.0, 28.0)
        AddRepeat(context.FilteredMeasuredValues, "Kminus", 30.0, None)
        AddRepeat(context.FilteredMeasuredValues, "Kminus", None, 28.0)
        AddRepeat(context.FilteredMeasuredValues, "Kminus", None, None)

        Dim kminus = Run(context).ReagentResults("Kminus")

        Assert.Equal(4, kminus.Count)
        ' In Kminus, a Green Ct names the test and gives Error_Contamination. An Orange Ct alone
        ' names only the VKO and stays Ok, and no Ct at all gives Ok with both messages left
        ' Nothing.
        AssertVerdict(kminus(0), "Error_Contamination", True, "(TestNameEngPos, VkoNameEngPos)", "(TestNameRusPos, VkoNameRusPos)")
        AssertVerdict(kminus(1), "Error_Contamination", True, "(TestNameEngPos)", "(TestNameRusPos)")
        AssertVerdict(kminus(2), "Ok", False, "(VkoNameEngPos)", "(VkoNameRusPos)")
        AssertVerdict(kminus(3), "Ok", False, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub Job4_KplusFailsAboveItsLimitsOrWithoutCt()
        Dim context = NewContext()
        AddRepeat(context.FilteredMeasuredValues, "Kplus", 32.0, 31.0)
        AddRepeat(context.FilteredMeasuredValues, "Kplus", 32.5, 25.0)
        AddRepeat(context.FilteredMeasuredValues, "Kplus", None, 25.0)
        AddRepeat(context.FilteredMeasuredValues, "Kplus", 25.0, 31.5)
        AddRepeat(context.FilteredMeasuredValues, "Kplus", 33.0, None)

        Dim kplus = Run(context).ReagentResults("Kplus")

        ' With CtKplusSpec 32 and CtKplusVKO 31, a Ct equal to its limit passes (32, 31), while
        ' 32.5 or 31.5 fails. A missing Ct fails the same way, and when both channels fail, both
        ' Neg names are joined.
        AssertVerdict(kplus(0), "Ok", False, Nothing, Nothing)
        AssertVerdict(kplus(1), "Error_Failure", True, "(TestNameEngNeg)", "(TestNameRusNeg)")
        AssertVerdict(kplus(2), "Error_Failure", True, "(TestNameEngNeg)", "(TestNameRusNeg)")
        AssertVerdict(kplus(3), "Error_Failure", True, "(VkoNameEngNeg)", "(VkoNameRusNeg)")
        AssertVerdict(kplus(4), "Error_Failure", True, "(TestNameEngNeg, VkoNameEngNeg)", "(TestNameRusNeg, VkoNameRusNeg)")
    End Sub

    <Fact>
    Public Sub Job5_BminusVerdictPerRepeat()
        Dim context = NewContext()
        AddRepeat(context.FilteredMeasuredValues, "Bminus", 36.0, 25.0)
        AddRepeat(context.FilteredMeasuredValues, "Bminus", None, 31.0)
        AddRepeat(context.FilteredMeasuredValues, "Bminus", None, None)

        Dim bminus = Run(context).ReagentResults("Bminus")

        ' In Bminus, a Green Ct of 36 counts as contamination. An Orange Ct alone is Ok but
        ' carries the BminusVKOComment settings as a comment.
        AssertVerdict(bminus(0), "Error_Contamination", True, "(TestNameEngPos)", "(TestNameRusPos)")
        AssertVerdict(bminus(1), "Ok", False, "(BminusVKOCommentEng)", "(BminusVKOCommentRus)")
        AssertVerdict(bminus(2), "Ok", False, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub Job6_BplusIsJudgedWhenUseControlBplusIsOne()
        Dim context = NewContext()
        AddRepeat(context.FilteredMeasuredValues, "Bplus", 36.0, 25.0)
        AddRepeat(context.FilteredMeasuredValues, "Bplus", 30.0, 35.0)
        AddRepeat(context.FilteredMeasuredValues, "Bplus", 30.0, 25.0)

        Dim bplus = Run(context).ReagentResults("Bplus")

        ' Bplus is checked against CtBplusSpec 35 and CtBplusVKO 34. Green 36 fails with the Neg
        ' test name, Orange 35 gives Ok with the BminusVKOComment texts, and 30 with 25 is Ok
        ' without a comment.
        AssertVerdict(bplus(0), "Error_Contamination", True, "(TestNameEngNeg)", "(TestNameRusNeg)")
        AssertVerdict(bplus(1), "Ok", False, "(BminusVKOCommentEng)", "(BminusVKOCommentRus)")
        AssertVerdict(bplus(2), "Ok", False, Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub Bplus_WithoutUseControlBplusHasNoEntry()
        Dim context = NewContext()
        ' Without the UseControlBplus setting, Bplus repeats get no result entry and RunStatus
        ' stays Ok.
        context.SerieValues.Remove("UseControlBplus")
        AddRepeat(context.FilteredMeasuredValues, "Bplus", 36.0, 25.0)

        Dim result = Run(context)

        Assert.Equal(E_RunStatus.Ok, result.RunStatus)
        Assert.False(result.ReagentResults.ContainsKey("Bplus"))
    End Sub

    <Fact>
    Public Sub Job7_SampleVerdicts()
        Dim context = NewContext()
        AddSample(context.FilteredMeasuredValues, 25.0, 26.0)
        AddSample(context.FilteredMeasuredValues, 33.0, 26.0)
        AddSample(context.FilteredMeasuredValues, 36.0, 26.0)
        AddSample(context.FilteredMeasuredValues, None, 26.0)
        AddSample(context.FilteredMeasuredValues, 36.0, 31.0)

        Dim samples = Run(context).SamplesResults

        Assert.Equal(5, samples.Count)
        ' Green 25 and 33 are expected to be Positive, 36 Controversial with the reorder comment,
        ' and no Green Ct Negative. Green 36 with Orange 31, above CtVKO 30, is expected to be
        ' Invalid and marked as an error.
        AssertVerdict(samples(0), "Positive", False, Nothing, Nothing)
        AssertVerdict(samples(1), "Positive", False, Nothing, Nothing)
        AssertVerdict(samples(2), "Controversial", False, "SampleReorderCommentEng", "SampleReorderCommentRus")
        AssertVerdict(samples(3), "Negative", False, Nothing, Nothing)
        AssertVerdict(samples(4), "Invalid", True, "SampleVKOCommentEng", "SampleVKOCommentRus")
    End Sub

    <Fact>
    Public Sub OnlyTheFilteredValuesDecide()
        Dim context = NewContext()
        AddSample(context.SourceMeasuredValues, 36.0, 26.0)
        AddSample(context.ProcessedMeasuredValues, None, 26.0)
        AddSample(context.FilteredMeasuredValues, 25.0, 26.0)
        AddRepeat(context.SourceMeasuredValues, "Kminus", 30.0, 28.0)
        AddRepeat(context.ProcessedMeasuredValues, "Kminus", 30.0, 28.0)

        Dim result = Run(context)

        ' Only FilteredMeasuredValues decides the outcome: the Source and Processed samples and
        ' their Kminus repeats leave no trace in the results.
        Assert.Equal("Positive", Verdict(Assert.Single(result.SamplesResults)).Result)
        Assert.False(result.ReagentResults.ContainsKey("Kminus"))

        ' Replacing the single filtered sample with one that has no Cts yields NoDataError, even
        ' though the other two sets still hold Cts.
        context.FilteredMeasuredValues.Samples(0) = Measured(Of Sample)(None, None)
        Assert.Equal(E_RunStatus.NoDataError, Run(context).RunStatus)
    End Sub

    <Fact>
    Public Sub Job8_CtPerChannelWithZeroForAMissingChannel()
        Dim context = NewContext()
        AddRepeat(context.FilteredMeasuredValues, "Kminus", None, 28.5)
        AddSample(context.FilteredMeasuredValues, 24.5, Nothing)

        Dim result = Run(context)

        Dim kminus = result.ReagentResults("Kminus")(0)
        ' A channel that is present without a Ct reports None, while a channel missing from the
        ' sample reports 0.0.
        Assert.Equal(None, Ct(kminus, "Green"))
        Assert.Equal(28.5, Ct(kminus, "Orange"))
        Dim sample = result.SamplesResults(0)
        Assert.Equal(24.5, Ct(sample, "Green"))
        Assert.Equal(0.0, Ct(sample, "Orange"))
    End Sub
End Class
