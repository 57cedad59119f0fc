' Stand-in for the client of the maker's licence service (LicenseLib), which can't be had here. It
' grants no licence: its licence form always answers that the licence is refused.
Namespace IXVINOR_ClassLib

    Public Module LicenseLib

        Public Sub FrmLicense_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
            If pVal.BeforeAction AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                BubbleEvent = False
                Throw New UnauthorizedAccessException("Licence refusée : le service de licences n'est pas joignable.")
            End If
        End Sub

    End Module

End Namespace
