' Stand-in for the instrument software's plug-in contract assembly CalculationLib, which ships
' with that host and cannot be had here. It holds only the members that the plug-in uses.

Public Interface ICalculator
    Function Calculate(context As CalculationContext) As ResultContext
End Interface

Public Class CalculationContext
    Public SerieValues As New Dictionary(Of String, Object)
    ''' <summary>Mix name -> channel name -> channel info.</summary>
    Public ChannelsInfo As New Dictionary(Of String, Dictionary(Of String, ChannelInfo))
    Public SourceMeasuredValues As New MeasuredValues()
    Public ProcessedMeasuredValues As New MeasuredValues()
    Public FilteredMeasuredValues As New MeasuredValues()
End Class

Public Class MeasuredValues
    Public RunValues As New Dictionary(Of String, Object)
    ''' <summary>Control kind, such as "Kminus", -> its wells.</summary>
    Public ReagentValues As New Dictionary(Of String, List(Of WellValues))
    Public Samples As New List(Of SampleValues)
End Class

Public Class WellValues
    ''' <summary>Mix name -> point.</summary>
    Public Points As New Dictionary(Of String, PointValues)
End Class

Public Class SampleValues
    Inherits WellValues
    Public Age As Double
    Public Sex As E_Sex
    Public Biomaterial As String
End Class

Public Class PointValues
    ''' <summary>Channel name -> channel.</summary>
    Public Channels As New Dictionary(Of String, ChannelValues)
End Class

Public Class ChannelValues
    ''' <summary>"Ct" as a Double, "FluorescenceValues" as a Double().</summary>
    Public Values As New Dictionary(Of String, Object)
End Class

Public Class ChannelInfo
    Public Name As String
    Public IsVko As Boolean
    Public TestDetecting As String
    Public ChannelBinding1 As String
    Public ChannelBinding2 As String
End Class

Public Enum E_Sex
    NotDetermined
    Male
    Female
End Enum

Public Enum E_RunStatus
    Completed
    NoData
End Enum

Public Class TestResult
    Public IsError As Boolean
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
End Class

Public Class EnumTestResult
    Inherits TestResult
    Public Result As String
End Class

Public Class ResultContext
    Public RunStatus As E_RunStatus
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
    ''' <summary>Control kind -> one result per well.</summary>
    Public ReagentResults As New Dictionary(Of String, List(Of EndResult))
    Public SamplesResults As New List(Of EndResult)
End Class

Public Class EndResult
    Public TestResults As New Dictionary(Of String, TestResult)
    Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
End Class

Public Class AdditionalResultForMix
    Public ChannelResults As New Dictionary(Of String, AdditionalResultForChannel)
End Class

Public Class AdditionalResultForChannel
    Public Results As New Dictionary(Of String, Object)
End Class
