' Stands in for WMI, which is part of Windows: the System.Management types that getInfo and the
' wmic/powershell stand-in call, answering each query from the machine file that the environment
' variable WMI_REPOSITORY names. One instance a line, "Class|Property=Value|Property=Value...";
' blank lines and lines that start with "#" are skipped. Class and property names match without
' regard to case, and a property an instance lacks reads as Nothing.

Public Class ManagementObjectSearcher
    Implements IDisposable

    Private ReadOnly className As String

    Public Sub New()
    End Sub

    ''' <summary>Only the class after FROM counts: every property of its instances is returned.</summary>
    Public Sub New(queryString As String)
        className = Regex.Match(queryString, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
    End Sub

    ''' <summary>Throws, as a failed WMI query does, when WMI_REPOSITORY is unset or names no file.</summary>
    Public Function [Get]() As ManagementObjectCollection
        Dim repository = Environment.GetEnvironmentVariable("WMI_REPOSITORY")
        If String.IsNullOrEmpty(repository) Then Throw New InvalidOperationException("WMI_REPOSITORY is not set")

        Dim instances As New List(Of ManagementObject)
        For Each line In File.ReadAllLines(repository)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim fields = line.Split("|"c)
            If Not fields(0).Trim().Equals(className, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim instance As New ManagementObject
            For Each field In fields.Skip(1)
                Dim pair = field.Split("="c, 2)
                instance.values(pair(0).Trim()) = If(pair.Length = 2, pair(1), "")
            Next
            instances.Add(instance)
        Next
        Return New ManagementObjectCollection(instances)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private ReadOnly instances As List(Of ManagementObject)

    Friend Sub New(instances As List(Of ManagementObject))
        Me.instances = instances
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return instances.GetEnumerator()
    End Function
End Class

Public Class ManagementObject
    Implements IDisposable

    Friend ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(propertyName As String) As Object
        Get
            Dim value As Object = Nothing
            values.TryGetValue(propertyName, value)
            Return value
        End Get
    End Property

    ''' <summary>The property names as the machine file spells them.</summary>
    Public ReadOnly Property Properties As ICollection(Of String)
        Get
            Return values.Keys
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
