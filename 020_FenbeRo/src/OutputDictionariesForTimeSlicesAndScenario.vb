''' <summary>
''' The output values of one variable on a report, by time slice, for one scenario (see the
''' ScenarioOutputs alias in ReportCreator).
''' </summary>
Public Class OutputDictionariesForTimeSlicesAndScenario
End Class
