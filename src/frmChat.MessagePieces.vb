' Splits a string into consecutive pieces no longer than a given length, in their original order.
Partial Public Class frmChat

    Private Function GetFixedLengthString(ByVal str As String, ByVal length As Integer) As List(Of String)
        ' Null or empty input returns Nothing, not an empty list.
        If IsNothingOrEmpty(str) Then Return Nothing
        Dim liststr As New List(Of String)    ' used generic for string
        Dim counter As Integer
        Dim i As Integer

        If str.Length <= length Then
            liststr.Add(str)
        Else
            ' Example: 10 characters with length 4 give pieces of 4, 4 and 2. An exact multiple,
            ' such as 8, ends with a full piece and no empty one.
            Do
                counter += 1
                Dim strRes = str.Substring(0, length)
                liststr.Add(strRes)
                str = str.Substring(length)
                i = str.Length
            Loop Until i <= length
            liststr.Add(str)
        End If
        Return liststr
    End Function

End Class
