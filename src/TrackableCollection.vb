' Provides an observable collection that rejects duplicates and clears itself one item at a time,
' plus a byte-array equality helper.
Imports System.Collections.ObjectModel

Public Class TrackableCollection(Of T)
    Inherits ObservableCollection(Of T)

    ''' <summary>
    ''' Removes items through Remove so handlers get one Remove notification per item instead of a
    ''' single Reset; the loop walks a copy because the collection changes during it.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each item As T In (New List(Of T)(Me))
            Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' An item already present by Contains is silently skipped, so adding a duplicate leaves Count
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Int32, ByVal item As T)
        If Not Contains(item) Then
            MyBase.InsertItem(index, item)
        End If
    End Sub
End Class

Public Module EqualityComparer
    ''' <summary>
    ''' Returns True for the same reference, including both Nothing. Two byte arrays are compared by
    ''' length and then byte by byte, so {1,2} against {1,2,3} gives False. Any other pair, even
    ''' equal non-array values, gives False.
    ''' </summary>
    Public Function BinaryEquals(binaryValue1 As Object, binaryValue2 As Object) As Boolean
        If (Object.ReferenceEquals(binaryValue1, binaryValue2)) Then
            Return True
        End If

        Dim array1 As Byte() = TryCast(binaryValue1, Byte())
        Dim array2 As Byte() = TryCast(binaryValue2, Byte())
        If (Not array1 Is Nothing AndAlso Not array2 Is Nothing) Then

            If (array1.Length <> array2.Length) Then
                Return False
            End If
            For i As Integer = 0 To array1.Length - 1
                If (array1(i) <> array2(i)) Then
                    Return False
                End If

            Next
            Return True
        End If
        Return False
    End Function
End Module
