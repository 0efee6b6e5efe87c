''' <summary>
''' Orders SRTAudioStream objects by ascending Index, so sorting puts lower stream indexes first and
''' treats equal indexes as equal.
''' </summary>
Public Class SRTAudioStreamSorter
    Implements IComparer(Of SRTAudioStream)

    Public Function Compare(x As SRTAudioStream, y As SRTAudioStream) As Integer Implements IComparer(Of SRTAudioStream).Compare

        If x.Index > y.Index Then
            Return 1
        ElseIf x.Index < y.Index Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
