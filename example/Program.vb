Imports System.IO
Imports SubsetFont

' Randomizes the family and full names of the .ttf named by the first argument and writes the font
' to the file named by the second.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim data = File.ReadAllBytes(args(0))
        Try
            Dim changes = FontNameRandomizer.Randomize(data)
            File.WriteAllBytes(args(1), data)
            For Each entry In changes
                Console.WriteLine("{0} -> {1}", entry.Key, entry.Value)
            Next
            Return 0
        Catch ex As InvalidDataException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
