' Stand-in for WMI's System.Management, which throws NotImplementedException under Mono.
' Only what the two programs call: a query on Win32_SoundDevice lists this machine's sound cards
' from Linux's card list (/proc/asound/cards, or the file named by the environment variable
' SOUND_CARDS_FILE), one ManagementObject a card, its "Name" the text after "]: " on the card's
' first line. Any other class gives an empty collection.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class ManagementObjectSearcher
    Implements IDisposable

    Private ReadOnly Query As String

    Public Sub New(ByVal queryString As String)
        Query = queryString
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim found As New List(Of ManagementObject)
        If Query.IndexOf("Win32_SoundDevice", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim path As String = Environment.GetEnvironmentVariable("SOUND_CARDS_FILE")
            If String.IsNullOrEmpty(path) Then path = "/proc/asound/cards"
            If File.Exists(path) Then
                For Each line As String In File.ReadAllLines(path)
                    Dim card As Match = Regex.Match(line, "^\s*\d+\s+\[[^\]]*\]:\s(.*)$")
                    If card.Success Then found.Add(New ManagementObject("Name", card.Groups(1).Value.Trim()))
                Next
            End If
        End If
        Return New ManagementObjectCollection(found)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable, IDisposable

    Private ReadOnly Items As List(Of ManagementObject)

    Friend Sub New(ByVal objects As List(Of ManagementObject))
        Items = objects
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObject
    Private ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal name As String, ByVal value As Object)
        Properties(name) = value
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Dim value As Object = Nothing
            Properties.TryGetValue(propertyName, value)
            Return value
        End Get
    End Property
End Class
