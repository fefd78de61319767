' Stand-in for the Sync Suite's PDStandardLib interop library. The handheld is the folder Handheld in the
' current directory; a database is the text file Handheld/<name>.db: first line "<creator> <type>", then
' one line per record, "<uniqueId> <attributes> <category> <hex of the record's bytes>".
Namespace PDStandardLib
    Public Enum ERecordAttributes
        None = 0
    End Enum

    Friend Module Handheld
        Public Function FromHex(hex As String) As Byte()
            Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        End Function
    End Module

    Public Class PDRecordAdapter
        Private ReadOnly fileName As String
        Private ReadOnly header As String
        Private ReadOnly records As New List(Of String())
        Public Property IterationIndex As Integer
        Public Property EOF As Boolean

        Friend Sub New(fileName As String)
            Me.fileName = fileName
            Dim lines = File.ReadAllLines(fileName)
            header = lines(0)
            records.AddRange(lines.Skip(1).Select(Function(line) line.Split(" "c)))
        End Sub

        Public Function ReadNext(ByRef index As Integer, ByRef uniqueId As Object, ByRef category As Integer, ByRef attributes As ERecordAttributes) As Object
            EOF = IterationIndex >= records.Count
            If EOF Then Return Nothing
            Dim record = records(IterationIndex)
            index = IterationIndex
            uniqueId = CInt(record(0))
            attributes = CInt(record(1))
            category = CInt(record(2))
            IterationIndex += 1
            Return Handheld.FromHex(record(3))
        End Function

        ' A unique ID that is Nothing, 0 or unknown appends the record under a new ID, handed back.
        Public Sub Write(ByRef uniqueId As Object, ByVal attributes As ERecordAttributes, ByVal category As Integer, ByVal data As Object)
            Dim id As Integer = If(uniqueId Is Nothing, 0, CInt(uniqueId))
            Dim at = records.FindIndex(Function(r) CInt(r(0)) = id)
            If at < 0 Then
                id = records.Select(Function(r) CInt(r(0))).DefaultIfEmpty().Max() + 1
                at = records.Count
                records.Add(Nothing)
            End If
            records(at) = {id.ToString, CInt(attributes).ToString, category.ToString, BitConverter.ToString(data).Replace("-", "")}
            uniqueId = id
            File.WriteAllLines(fileName, {header}.Concat(records.Select(Function(r) String.Join(" ", r))))
        End Sub
    End Class
End Namespace
