Imports System.IO
Imports System.Reflection

Namespace Global.SAPStudio.Utils.IO
    ''' <summary>
    ''' Writes a structure of UInt16 and UInt32 fields at the stream's position, field by field in
    ''' declaration order.
    ''' </summary>
    Public NotInheritable Class ObjectWriter(Of T As Structure)
        Public Shared Sub Write(ByVal value As T, ByVal stream As Stream, ByVal littleEndian As Boolean)
            For Each field In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance).OrderBy(Function(f) f.MetadataToken)
                Dim bytes As Byte()
                If field.FieldType Is GetType(UShort) Then
                    bytes = BitConverter.GetBytes(CUShort(field.GetValue(value)))
                Else
                    bytes = BitConverter.GetBytes(CUInt(field.GetValue(value)))
                End If
                ' False gives big-endian, the byte order of a TrueType file.
                If BitConverter.IsLittleEndian <> littleEndian Then
                    Array.Reverse(bytes)
                End If
                stream.Write(bytes, 0, bytes.Length)
            Next
        End Sub
    End Class
End Namespace
