''' <summary>
''' Holds one answer to a question: the QDDID, an option ID, a text value and a decimal value.
''' NewQuestionInfo copies its four arguments into those fields unchanged and applies no checks.
''' </summary>
Friend Class DataFromMPOS_QuestionDetailInfo
    Public QDDID As Integer
    Public OptionID As Integer
    Public QDVTextValue As String
    Public QDVValue As Decimal

    Public Shared Function NewQuestionInfo(ByVal qddID As Integer, ByVal optionID As Integer, ByVal textValue As String, ByVal value As Decimal) As DataFromMPOS_QuestionDetailInfo
        Dim questionInfo As DataFromMPOS_QuestionDetailInfo = New DataFromMPOS_QuestionDetailInfo()
        questionInfo.QDDID = qddID
        questionInfo.OptionID = optionID
        questionInfo.QDVTextValue = textValue
        questionInfo.QDVValue = value
        Return questionInfo
    End Function
End Class
