''' <summary>
''' Orders contracts by Description with String.Compare. The same reference compares equal, a
''' Contract sorts before any non-Contract value, Nothing included, and two non-Contract values
''' throw an exception. ContractList.GetSortedList uses it.
''' </summary>
Friend Class ContractComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        If x Is y Then Return 0

        If TypeOf (x) Is Contract AndAlso TypeOf (y) Is Contract Then
            Dim oX As Contract = DirectCast(x, Contract)
            Dim oY As Contract = DirectCast(y, Contract)
            Return String.Compare(oX.Description, oY.Description)
        ElseIf TypeOf (x) Is Contract Then
            Return -1
        ElseIf TypeOf (y) Is Contract Then
            Return 1
        Else
            Throw New Exception("ContractComparer::Compare Error - Neither object a contract.")
        End If

    End Function

End Class
