Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter

''' <summary>
''' Installation of B1-EDI's database objects.
''' </summary>
Public Module modB1EDI

    Private Const ParamsTable As String = "IXVINOR_EDI_PARAMS"

    ''' <summary>
    ''' Creates the parameters table and those of its fields that are missing; existing ones are left
    ''' alone. pWaiter, when given, shows the step under way. A DI error is thrown with its description.
    ''' </summary>
    Public Sub CheckInstall(ByVal pCompany As SAPbobsCOM.Company, ByVal pWaiter As clsWaiter)
        If pWaiter IsNot Nothing Then pWaiter.Show("Création de la table " & ParamsTable & "...", "CC")
        If Not SBOTools.AddUserTable(pCompany, ParamsTable, "B1-EDI paramètres") Then Throw New Exception(SBOTools.LastErrorString)
        For Each field As Object() In {
                New Object() {"Type", "Type (I import / E export)", SAPbobsCOM.BoFieldTypes.db_Alpha, 1},
                New Object() {"Name", "Nom", SAPbobsCOM.BoFieldTypes.db_Alpha, 100},
                New Object() {"FileType", "Type de fichier", SAPbobsCOM.BoFieldTypes.db_Alpha, 20},
                New Object() {"Objtype", "Type d'objet", SAPbobsCOM.BoFieldTypes.db_Alpha, 20},
                New Object() {"SqlComp", "Condition SQL", SAPbobsCOM.BoFieldTypes.db_Memo, 0},
                New Object() {"ErrDir", "Répertoire des erreurs", SAPbobsCOM.BoFieldTypes.db_Alpha, 254},
                New Object() {"ExpDir", "Répertoire d'export", SAPbobsCOM.BoFieldTypes.db_Alpha, 254}}
            If pWaiter IsNot Nothing Then pWaiter.Show("Création du champ U_" & field(0) & "...", "CC")
            If Not SBOTools.AddUserField(pCompany, ParamsTable, field(0), field(1), field(2), field(3)) Then Throw New Exception(SBOTools.LastErrorString)
        Next
    End Sub

End Module
