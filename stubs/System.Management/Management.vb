' Stand-in for System.Management (WMI), which Mono does not implement: only the members that
' ComportManager calls. ManagementClass(name).GetInstances reads name + ".txt" in the current
' folder (no file: no instances): tab-separated, the first line the property names, one instance
' a line; a property whose name ends in [] is a string array, its value split at ';'.
Imports System.IO

Public Class ManagementBaseObject
    Friend ReadOnly Properties As New Dictionary(Of String, Object)

    Default Public ReadOnly Property Item(propertyName As String) As Object
        Get
            Dim value As Object = Nothing
            Properties.TryGetValue(propertyName, value)
            Return value
        End Get
    End Property
End Class

Public Class ManagementObject
    Inherits ManagementBaseObject

    ' Nothing to release: the properties are read from a file.
    Public Sub Dispose()
    End Sub
End Class

Public Class ManagementClass
    Inherits ManagementObject
    Private ReadOnly className As String

    Public Sub New(path As String)
        className = path
    End Sub

    Public Function GetInstances() As ManagementObjectCollection
        Dim instances As New List(Of ManagementBaseObject)
        If File.Exists(className & ".txt") Then
            Dim lines As String() = File.ReadAllLines(className & ".txt")
            Dim names As String() = lines(0).Split(ControlChars.Tab)
            For Each line As String In lines.Skip(1).Where(Function(l) l <> "")
                Dim values As String() = line.Split(ControlChars.Tab)
                Dim instance As New ManagementObject
                For i As Integer = 0 To Math.Min(names.Length, values.Length) - 1
                    If names(i).EndsWith("[]") Then
                        instance.Properties(names(i).TrimEnd("["c, "]"c)) = values(i).Split(";"c)
                    Else
                        instance.Properties(names(i)) = values(i)
                    End If
                Next
                instances.Add(instance)
            Next
        End If
        Return New ManagementObjectCollection(instances)
    End Function
End Class

Public Class ManagementObjectCollection
    Private ReadOnly instances As List(Of ManagementBaseObject)

    Friend Sub New(_instances As List(Of ManagementBaseObject))
        instances = _instances
    End Sub

    Public Function GetEnumerator() As ManagementObjectEnumerator
        Return New ManagementObjectEnumerator(instances.GetEnumerator())
    End Function

    Public Sub Dispose()
        instances.Clear()
    End Sub

    Public Class ManagementObjectEnumerator
        Implements IDisposable
        Private instances As List(Of ManagementBaseObject).Enumerator

        Friend Sub New(_instances As List(Of ManagementBaseObject).Enumerator)
            instances = _instances
        End Sub

        Public ReadOnly Property Current As ManagementBaseObject
            Get
                Return instances.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean
            Return instances.MoveNext()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Class
