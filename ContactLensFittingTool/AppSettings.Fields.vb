' Declares the preference enums and the field half of the settings class, with each field's
' initializer as its default. Every setting is a public instance field, the shape that
' SettingsJson reflects over. A value therefore persists only if it is such a field of a type
' SettingsJson can convert, such as the strings, numbers, booleans, enums and Rectangle used here.
' The shared clamp functions hold lens figures to fixed ranges. AppDataFolder names a folder under
' the roaming application data directory.
Imports System.IO
Imports System.Text.Json.Serialization

''' <summary>
''' When written through SettingsJson, enum values are stored by member name and read back ignoring
''' case. Reordering members does no harm, but renaming one makes a saved choice fail to parse, so
''' that field keeps its default.
''' </summary>
Public Enum MeasurementSystem
    Metric
    Imperial
End Enum

Public Enum LensInfoPrecision
    Nearest05
    Nearest025
End Enum

''' <summary>Follow-up wording: "next review" or "next clinical review".</summary>
Public Enum FollowupStyle
    CheckUp
    ClinicalReview
End Enum

''' <summary>Default eye for the OCT scan dialog and OCT-derived lens vaults.</summary>
Public Enum OctDefaultEye
    OD
    OS
    Left
End Enum

Partial Public Class AppSettings
    '--- Workspace ---
    Public ViewOnTop As Boolean = False

    '--- Fitting defaults ---
    Public InitialCentralLensApex As Single = 120
    Public ClickThicknessApex As Single = 150
    Public OdOcularSideCorneaThickness As Single = 0.45F
    Public OsOcularSideCorneaThickness As Single = 0.45F

    '--- Lens information precision ---
    Public LensInfoPrecision As LensInfoPrecision = LensInfoPrecision.Nearest05

    '--- Measurement units ---
    Public MeasurementSystem As MeasurementSystem = MeasurementSystem.Metric
    Public Dp As Integer = 0

    '--- Follow-up ---
    Public FollowupStyle As FollowupStyle = FollowupStyle.CheckUp

    '--- OCT ---
    Public DefaultOct As OctDefaultEye = OctDefaultEye.OD

    '--- Window placement ---
    Public MainWindowBounds As Rectangle = Rectangle.Empty
    Public MainWindowState As FormWindowState = FormWindowState.Maximized
    Public RememberWindowPositions As Boolean = True
    Public CalibratorWindowPosition As String = ""

    '--- Custom Diagnostic Chart lens specifications ---
    Public CustomLens1Name As String = "Custom Lens 1"
    Public CustomLens1Diameter As Single = 15.5
    Public CustomLens1Power As Single = -3.0
    Public CustomLens1FitSurface As Single = 9.0
    Public CustomLens2Name As String = "Custom Lens 2"
    Public CustomLens2Diameter As Single = 14.5
    Public CustomLens2Power As Single = -3.0
    Public CustomLens2FitSurface As Single = 9.0

    ''' <summary>Nearest clinically sensible value, generous at the ends for unusual cases.</summary>
    Public Shared Function ClampLensDiameter(ByVal v As Single) As Single
        ' Applies Min to the upper bound, then Max to the lower bound: 22 gives 20, 3 gives 5 and
        ' 14.2 passes unchanged. A NaN input comes back as NaN.
        Return Math.Max(5.0F, Math.Min(20.0F, v))
    End Function
    Public Shared Function ClampLensPower(ByVal v As Single) As Single
        ' Holds the value to the range -35 to 35, so -40 becomes -35.
        Return Math.Max(-35.0F, Math.Min(35.0F, v))
    End Function
    Public Shared Function ClampFitSurface(ByVal v As Single) As Single
        ' Holds the value to the range 4 to 12, so 3.5 becomes 4 and 13 becomes 12.
        Return Math.Max(4.0F, Math.Min(12.0F, v))
    End Function

    '--- Privacy & logging ---
    Public CreateLogFilesOnExit As Boolean = True
    Public DeleteOldLogsAfter12Months As Boolean = True

    Public ReportMailboxAccount As String = ""
    Public LastReportTime As String = ""
    Public HidePatientEmailsOnScreen As Boolean = True

    '--- Printing ---
    Public PageSetupFile As String = ""
    Public ColorPrinterWarningEnabled As Boolean = True

    Public Shared ReadOnly Property AppDataFolder As String
        Get
            ' Recomputed on every read. The path is only built here; nothing in this code creates
            ' the folder.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MinerexPrestige")
        End Get
    End Property

End Class
