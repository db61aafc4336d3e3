Imports System.Buffers.Binary
Imports System.IO

Namespace Global.SAPStudio.Utils.IO
    ''' <summary>
    ''' A BinaryReader whose 16- and 32-bit reads take big-endian byte order, as in a TrueType file.
    ''' </summary>
    Public Class BigEndianBinaryReader
        Inherits BinaryReader

        Public Sub New(ByVal input As Stream)
            MyBase.New(input)
        End Sub

        ' BinaryReader always reads little-endian, so reversing gives big-endian on any host. Reading
        ' past the end raises EndOfStreamException.
        Public Overrides Function ReadUInt16() As UShort
            Return BinaryPrimitives.ReverseEndianness(MyBase.ReadUInt16())
        End Function

        Public Overrides Function ReadUInt32() As UInteger
            Return BinaryPrimitives.ReverseEndianness(MyBase.ReadUInt32())
        End Function
    End Class
End Namespace
