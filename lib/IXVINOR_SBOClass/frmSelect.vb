''' <summary>
''' The shared selection form: its cancel button closes it.
''' </summary>
Public Class frmSelect

    Public Const FormType As String = "IXVINOR_Select"

    Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.FormTypeEx <> FormType OrElse pEvent.BeforeAction Then Exit Sub
        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "2" Then
            SBOTools.SBOapp.Forms.Item(pFormUID).Close()
        End If
    End Sub

End Class
