''' <summary>
''' Class that implements IAnalysisFlavor and adds no members of its own.
''' </summary>
Public Class AnalysisFlavor : Implements IAnalysisFlavor

End Class
