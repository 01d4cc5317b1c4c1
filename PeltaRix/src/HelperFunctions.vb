' Provides shared helpers for comparing dictionaries by content, matching boolean-like strings
' against their digit forms, and ending the process after a random delay. It also defines two
' plain settings classes, one for proxy options and a port and one for flags and two marks.
Imports System.Timers
Imports SelvoNia
Imports Newtonsoft
Imports Newtonsoft.Json
Imports RestSharp

Public Module HelperFunctions

    ''' <summary>
    ''' Compares two Dictionaries for equality
    ''' </summary>
    ''' <typeparam name="TKey">Type of Dictionary Key</typeparam>
    ''' <typeparam name="TValue">Type of Dictionary Values</typeparam>
    ''' <param name="dictionary">Dictionary to be compared</param>
    ''' <param name="otherDictionary">Dictionary to compare against</param>
    ''' <returns></returns>
    Public Function ContentEquals(Of TKey, TValue)(dictionary As Dictionary(Of TKey, TValue), otherDictionary As Dictionary(Of TKey, TValue)) As Boolean
        If dictionary Is Nothing And otherDictionary Is Nothing Then
            Return True
        ElseIf dictionary Is Nothing And otherDictionary IsNot Nothing Then
            Return False
        ElseIf otherDictionary Is Nothing And dictionary IsNot Nothing Then
            Return False
        ElseIf Not (dictionary.Count = otherDictionary.Count) Then
            Return False
        Else
            ' Both sides are sorted by key so insertion order doesn't matter, and pairs are
            ' compared by key and value. For example, {a:1,b:2} equals {b:2,a:1}.
            Return otherDictionary.OrderBy(Function(kvp) kvp.Key).SequenceEqual(dictionary.OrderBy(Function(kvp) kvp.Key))
        End If
    End Function

    ''' <summary>
    ''' Function to compare boolean like strings
    ''' </summary>
    ''' <param name="string1">String to Compare</param>
    ''' <param name="string2">String to Compare</param>
    ''' <returns></returns>
    Public Function CompareAsBoolean(string1 As String, string2 As String) As Boolean
        ' Only a word paired with its digit matches, with the word in any case and the digit
        ' exact. "False" and "0" match, but "false" and "false" return False, as does Nothing.
        If String.Equals(string1, "false", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(string2, "0", StringComparison.Ordinal) Then
            Return True
        ElseIf String.Equals(string1, "0", StringComparison.Ordinal) AndAlso String.Equals(string2, "false", StringComparison.OrdinalIgnoreCase) Then
            Return True
        ElseIf String.Equals(string1, "true", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(string2, "1", StringComparison.Ordinal) Then
            Return True
        ElseIf String.Equals(string1, "1", StringComparison.Ordinal) AndAlso String.Equals(string2, "true", StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Async Function DelayServiceRestart(eventLog As EventLog, reason As String) As Task
        Dim random As New Random
        ' The upper bound is exclusive, so the delay is 300 to 1799 seconds, about 5 to 30
        ' minutes.
        Dim randomDelay As Integer = random.Next(300, (30 * 60))
        eventLog.WriteEntry(($"{reason}. Restarting service in {randomDelay} seconds..."), EventLogEntryType.[Error])
        ' The seconds are converted to milliseconds. The largest value, 1,799,000, fits in
        ' Integer.
        Await Task.Delay(randomDelay * 1000)
        ' Exit code 3 ends the process, so the returned task never completes normally for its
        ' awaiter.
        Environment.Exit(3)
    End Function

End Module

Public Class NorletraAnywhereSettings

    Public UseProxy As Boolean
    Public ProxyAddress As String
    Public ProxyPort As String
    Public ProxyDomain As String
    Public ProxyUsername As String
    Public ProxyPassword As String
    Public ChangePort As Integer

    Public MyProxy As Net.WebProxy

End Class

Public Class AutoAccountSettings

    Public AmStarted As Boolean
    Public PmStarted As Boolean
    Public PupilOnTrip As Boolean
    Public EarlyLeaver As Boolean
    Public LateArrival As Boolean
    Public AmMark As String
    Public PmMark As String

End Class
