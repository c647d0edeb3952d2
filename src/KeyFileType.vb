''' <summary>
''' The key file's record, as Activation reads and writes it, and the rules that Activated checks.
''' </summary>
Public Class KeyFileType
    ''' <summary>
    ''' The length of a trial in days.
    ''' </summary>
    Public Const TrialLength As Integer = 30

    Public Serial As String
    Public MACaddresses As String()
    Public ActivationCode As String
    Public ErrorType As String
    Public activationProblem As Boolean
    Public istrial As Boolean
    Public trialStartdate As Date
    Public LastRunDate As Date

    ''' <summary>
    ''' True when the trial started more than TrialLength days ago.
    ''' </summary>
    Public Function expired() As Boolean
        Return DateDiff(DateInterval.Day, trialStartdate, Today) > TrialLength
    End Function

    ''' <summary>
    ''' True when a stored date is later than today: the clock was turned back.
    ''' </summary>
    Public Function isTimeTraveler() As Boolean
        Return trialStartdate.Date > Today Or LastRunDate.Date > Today
    End Function

    ''' <summary>
    ''' True when none of MACaddresses is among this machine's network addresses.
    ''' </summary>
    Public Function hasHardwareChanged() As Boolean
        For Each address As String In ActivationInfo.mac
            If Array.IndexOf(MACaddresses, address) >= 0 Then Return False
        Next
        Return True
    End Function
End Class
