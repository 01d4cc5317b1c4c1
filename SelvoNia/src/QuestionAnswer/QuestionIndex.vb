Namespace QuestionAnswer

    ''' <summary>
    ''' The place of a question in its list, as UpdateQuestionIndex sets it.
    ''' </summary>
    Public Class QuestionIndex
        Public QuestionID As Integer
        Public Index As Integer
    End Class

End Namespace
