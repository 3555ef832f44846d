''' <summary>
''' Builds the file paths for a data stream and its matching index stream in the results folder of
''' an execution. GenerateIndexStreamName calls GenerateDataStreamName and only swaps the extension,
''' so for the same arguments both paths differ only in their last part.
''' </summary>
Public Class dspAnalysisCfgHelper

    Private Const DATA_FILE_EXTENSION As String = ".tlf"
    Private Const INDEX_FILE_EXTENSION As String = ".tlx"

    Public Enum FileFormat
        FormatVersion1
        FormatVersion2
        FormatVersion3
    End Enum

    ''' <summary>
    ''' Generates file name to store BarStats in close relation to results file name
    ''' <execID>_T_<analysisID>
    ''' </summary>
    Public Shared Function GenerateDataStreamName(theAnalysisID As Integer, _
                                                  theExecutionID As Integer, _
                                                  isWalkForwardOptRun As Boolean, _
                                                  theVersion As FileFormat) As String
        Dim vSuffix As String = String.Empty
        Dim s As System.Text.StringBuilder

        ' FormatVersion2 and FormatVersion3 add a version suffix; FormatVersion1 falls to Case
        ' Else and adds none.
        Select Case theVersion
            Case dspAnalysisCfgHelper.FileFormat.FormatVersion2
                vSuffix = "_V2_"
            Case dspAnalysisCfgHelper.FileFormat.FormatVersion3
                vSuffix = "_V3_"
            Case Else
                vSuffix = String.Empty
        End Select

        ' With execution 5, analysis 12, FormatVersion2 and walk-forward set, the name is
        ' "5_T_12_V2_WF_.tlf" inside ResultsExternalFilesPath(5).
        s = New System.Text.StringBuilder(IO.Path.Combine(dspBase.ResultsExternalFilesPath(theExecutionID), _
                                                          theExecutionID.ToString & "_T_" & _
                                                          theAnalysisID.ToString & vSuffix))
        ' The marker goes after the version suffix, so with FormatVersion1 it joins the analysis
        ' ID directly, as in "5_T_12WF_.tlf".
        If isWalkForwardOptRun Then
            s.Append("WF_")
        End If
        s.Append(DATA_FILE_EXTENSION)
        Return s.ToString
    End Function
    ''' <summary>
    ''' Generates file name to store BarStats Index in close relation to results file name
    ''' </summary>
    Public Shared Function GenerateIndexStreamName(theAnalysisID As Integer, _
                                                   theExecutionID As Integer, _
                                                   isWalkForwardOptRun As Boolean, _
                                                   theVersion As FileFormat) As String
        ' The data name always ends in ".tlf", so only that ending becomes ".tlx", as in
        ' "5_T_12_V2_WF_.tlx".
        Return System.IO.Path.ChangeExtension(GenerateDataStreamName(theAnalysisID, _
                                                                     theExecutionID, _
                                                                     isWalkForwardOptRun, _
                                                                     theVersion), _
                                              INDEX_FILE_EXTENSION)
    End Function

End Class
