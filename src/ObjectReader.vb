Imports System.IO
Imports System.Reflection

Namespace Global.SAPStudio.Utils.IO
    ''' <summary>
    ''' Reads a structure of UInt16 and UInt32 fields, field by field in declaration order.
    ''' </summary>
    Public NotInheritable Class ObjectReader(Of T As Structure)
        Public Shared Function Read(ByVal reader As BinaryReader) As T
            ' Held as ValueType so SetValue changes this box and not a copy of it.
            Dim value As ValueType = New T()
            ' Constants are shared fields, so they are not part of the record.
            For Each field In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance).OrderBy(Function(f) f.MetadataToken)
                If field.FieldType Is GetType(UShort) Then
                    field.SetValue(value, reader.ReadUInt16())
                Else
                    field.SetValue(value, reader.ReadUInt32())
                End If
            Next
            Return DirectCast(value, T)
        End Function
    End Class
End Namespace
