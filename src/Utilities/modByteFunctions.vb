Imports System.Drawing
Imports System.IO

Namespace Global.Ralvaria.Utilities
    Public Module modByteFunctions
        ''' <summary>
        ''' The icon in .ico format, as Icon.Save writes it.
        ''' </summary>
        Public Function ConvertIconToByteArray(icIcon As Icon) As Byte()
            Using ms As New MemoryStream()
                icIcon.Save(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Module
End Namespace
