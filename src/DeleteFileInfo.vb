Imports System
Public Class DeleteFileInfo
    Implements IComparable
    Public FileName As String
    Public FileDate As DateTime
    ''' <summary>
    ''' Compares the other item's date with this one, reversing the usual order so sorting puts the
    ''' newest FileDate first. Nothing or any other type throws.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If Not (TypeOf obj Is DeleteFileInfo) Then
            Throw New Exception("Object is not DeleteFileInfo")
        End If

        Dim p As DeleteFileInfo = CType(obj, DeleteFileInfo)

        Return p.FileDate.CompareTo(FileDate)
    End Function
End Class
