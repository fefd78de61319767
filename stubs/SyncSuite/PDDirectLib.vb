' Stand-in for the Sync Suite's PDDirectLib interop library, over the handheld folder that
' PDStandardLib.vb describes. A preference is Handheld/<creator>.<id>.pref, its bytes in hex on one line.
' swap True means a value is stored in the handheld's big-endian order, False in the PC's little-endian order.
Imports PDStandardLib

Namespace PDDirectLib
    Public Enum EGetConduitInfo
        None = 0
    End Enum

    Public Enum EAccessModes
        None = 0
    End Enum

    Public Interface IPDClientNotify
        Function BeginProcess() As Boolean
        Function GetConduitInfo(ByVal infoType As EGetConduitInfo, ByVal dwCreatorId As Integer, ByVal dwUserId As Integer, ByVal bstrUserName As String) As Object
    End Interface

    Public Class PDDatabaseQuery
        ''' <summary>
        ''' adapterProgId and mode are ignored in this stub; the library uses them to pick the
        ''' record adapter and the access it grants.
        ''' </summary>
        Public Function OpenRecordDatabase(ByVal name As String, ByVal adapterProgId As String, ByVal mode As EAccessModes) As PDRecordAdapter
            Return New PDRecordAdapter(Path.Combine("Handheld", name + ".db"))
        End Function

        Public Function CreateRecordDatabase(ByVal name As String, ByVal adapterProgId As String, ByVal creator As String, ByVal type As String, ByVal mode As EAccessModes, ByVal flags As Integer, ByVal version As Integer, ByVal modificationNumber As Integer) As PDRecordAdapter
            ' flags, version and modificationNumber are ignored in this stub, while the library
            ' sets them in the new database's header.
            File.WriteAllLines(Path.Combine("Handheld", name + ".db"), {creator + " " + type})
            Return OpenRecordDatabase(name, adapterProgId, mode)
        End Function
    End Class

    Public Class PDDatabaseQueryClass
        Inherits PDDatabaseQuery
    End Class

    Public Class PDSystemAdapter
        ''' <summary>
        ''' backedUp is ignored and version is left unchanged in this stub, while the library
        ''' reports the preference's version through it.
        ''' </summary>
        Public Function ReadAppPreference(ByVal creator As String, ByVal id As Short, ByVal backedUp As Boolean, ByRef version As Integer) As Object
            Return Handheld.FromHex(File.ReadAllText(Path.Combine("Handheld", creator + "." + id.ToString + ".pref")).Trim())
        End Function
    End Class

    Public Class PDSystemAdapterClass
        Inherits PDSystemAdapter
    End Class

    Public Class PDUtility
        Public Function ByteArrayToWORD(ByVal data As Object, ByVal offset As Integer, ByVal swap As Boolean, ByRef value As Short) As Integer
            value = BitConverter.ToInt16(Take(data, offset, 2, swap), 0)
            Return offset + 2
        End Function

        Public Function ByteArrayToDWORD(ByVal data As Object, ByVal offset As Integer, ByVal swap As Boolean, ByRef value As Integer) As Integer
            value = BitConverter.ToInt32(Take(data, offset, 4, swap), 0)
            Return offset + 4
        End Function

        ' Reads one byte per character up to a zero byte or maxLength bytes; returns the offset past the zero byte.
        Public Function ByteArrayToBSTR(ByVal data As Object, ByVal offset As Integer, ByVal maxLength As Integer, ByRef text As String) As Integer
            Dim bytes As Byte() = data
            Dim count = 0
            Do While count < maxLength AndAlso bytes(offset + count) <> 0
                count += 1
            Loop
            text = Latin1.GetString(bytes, offset, count)
            Return offset + count + 1
        End Function

        Public Function WORDToByteArray(ByVal data As Object, ByVal offset As Integer, ByVal swap As Boolean, ByVal value As Short) As Integer
            Return Put(data, offset, BitConverter.GetBytes(value), swap)
        End Function

        Public Function DWORDToByteArray(ByVal data As Object, ByVal offset As Integer, ByVal swap As Boolean, ByVal value As Integer) As Integer
            Return Put(data, offset, BitConverter.GetBytes(value), swap)
        End Function

        Public Function BSTRToByteArray(ByVal data As Object, ByVal offset As Integer, ByVal text As String) As Integer
            Return Put(data, offset, Latin1.GetBytes(text + ChrW(0)), False)
        End Function

        Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

        Private Shared Function Take(ByVal data As Object, ByVal offset As Integer, ByVal count As Integer, ByVal swap As Boolean) As Byte()
            Dim bytes = CType(data, Byte()).Skip(offset).Take(count).ToArray()
            If swap Then Array.Reverse(bytes)
            Return bytes
        End Function

        Private Shared Function Put(ByVal data As Object, ByVal offset As Integer, ByVal bytes As Byte(), ByVal swap As Boolean) As Integer
            If swap Then Array.Reverse(bytes)
            bytes.CopyTo(CType(data, Byte()), offset)
            Return offset + bytes.Length
        End Function
    End Class

    Public Class PDUtilityClass
        Inherits PDUtility
    End Class
End Namespace
