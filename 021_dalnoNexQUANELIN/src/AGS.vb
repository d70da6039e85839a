''' <summary>
''' Looks up chemical attributes in two library tables through goBelleliaRulesData. A chemical's
''' group and description come from the chemicals table, keyed by the chemical passed in. A group's
''' order comes from the group table, keyed by the group name. Calling AgsChemicalGroup and then
''' AgsChemicalGroupOrder maps a chemical to its group's order.
''' </summary>
Public Class AGS

#Region "Table - AGS Chem Groups"
	Friend Const s_Table_AGSCHGP As String = "AGS_CHEM_GROUP"
	Friend Const s_AGSCHGP_Group As String = "Group"
	Friend Const s_AGSCHGP_Order As String = "Order"
#End Region

#Region "Table - AGS Chemicals"
	Friend Const s_Table_AGSCH As String = "AGS_CHEMICALS"
	Friend Const s_AGSCH_Code As String = "Code"
	Friend Const s_AGSCH_Desc As String = "Description"
	Friend Const s_AGSCH_Group As String = "Group"
#End Region

	''' <summary>
	''' These are the column names each table is expected to carry.
	''' </summary>
	Friend Shared _Required_AGSCH_Columns() As String =
	{s_AGSCH_Code, s_AGSCH_Desc, s_AGSCH_Group}

	Friend Shared _Required_AGSCHGP_Columns() As String =
	{s_AGSCHGP_Group, s_AGSCHGP_Order}

	Friend Shared Function AgsChemicalGroup(ByVal pvsAgsChemical As String) As String

		AgsChemicalGroup = ""
		Dim lsGroup As String = ""

		Try
			' A True return is treated as failure and gives an empty string, so the fetched value
			' is used only when the call returns False.
			If Not goBelleliaRulesData.LibraryTableDataGetFnB(s_Table_AGSCH, pvsAgsChemical, s_AGSCH_Group, lsGroup) Then
				AgsChemicalGroup = lsGroup
			Else
				AgsChemicalGroup = ""
			End If

		Catch ex As Exception
			MessageBox.Show("Error in AgsChemicalGroup: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
			' Unlike the other two lookups, an exception here shows an error box and then returns
			' whatever lsGroup held at that point.
			AgsChemicalGroup = lsGroup
		End Try

	End Function

	Friend Shared Function AgsChemicalDesc(ByVal pvsAgsChemical As String) As String

		AgsChemicalDesc = ""
		Dim lsDesc As String = ""

		Try
			If Not goBelleliaRulesData.LibraryTableDataGetFnB(s_Table_AGSCH, pvsAgsChemical, s_AGSCH_Desc, lsDesc) Then
				AgsChemicalDesc = lsDesc
			Else
				AgsChemicalDesc = ""
			End If
		Catch ex As Exception
			AgsChemicalDesc = ""
		End Try
	End Function

	Friend Shared Function AgsChemicalGroupOrder(ByVal pvsAgsChemicalGroup As String) As String

		AgsChemicalGroupOrder = ""
		Dim lsOrder As String = ""

		Try
			' The order comes back as text, so sorting by it compares strings unless the caller
			' converts it to a number.
			If Not goBelleliaRulesData.LibraryTableDataGetFnB(s_Table_AGSCHGP, pvsAgsChemicalGroup, s_AGSCHGP_Order, lsOrder) Then
				AgsChemicalGroupOrder = lsOrder
			Else
				AgsChemicalGroupOrder = ""
			End If
		Catch ex As Exception
			AgsChemicalGroupOrder = ""
		End Try
	End Function

End Class
