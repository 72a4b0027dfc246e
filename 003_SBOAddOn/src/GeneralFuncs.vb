Public Module GeneralFuncs
    ''' <summary>
    ''' Find a Child Node by Name, returns Nothing if not found
    ''' </summary>
    ''' <param name="Node">Root Node to search</param>
    ''' <param name="NodeName">Child Node to search</param>
    Public Function FindChildNode(ByVal Node As System.Xml.XmlNode, ByVal NodeName As String) As System.Xml.XmlNode
        ' Case-insensitive, and the node itself is tested first, so a node already named NodeName
        ' is returned as is.
        If Node.Name.ToLower = NodeName.ToLower Then
            Return Node
        ElseIf Node.HasChildNodes Then
            ' Depth-first in document order. A match deep inside an earlier child wins over a
            ' shallower match in a later sibling.
            For Each ChildNode As System.Xml.XmlNode In Node.ChildNodes
                Dim Result As System.Xml.XmlNode
                Result = FindChildNode(ChildNode, NodeName)
                If Not IsNothing(Result) Then Return Result
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the local value from the chosen value
    ''' </summary>
    ''' <param name="ChooseFromList">Choose From List event info</param>
    ''' <param name="ChooseFromListAlias">Chosen From List Alias</param>
    ''' <returns>Returned Selected Value</returns>
    Public Function GetChooseFromListValue(ByVal ChooseFromList As SAPbouiCOM.ChooseFromListEvent, ByVal ChooseFromListAlias As String) As String
        Dim oDataTable As SAPbouiCOM.DataTable
        Try
            oDataTable = ChooseFromList.SelectedObjects
            ' Only the first selected row is read. Any error, such as no selection or an unknown
            ' alias, returns "" instead of throwing.
            GetChooseFromListValue = oDataTable.GetValue(ChooseFromListAlias, 0).ToString
        Catch ex As Exception
            GetChooseFromListValue = ""
        End Try
    End Function

    ''' <summary>
    ''' Populates a ValidValues collection with the results of a Query
    ''' </summary>
    ''' <param name="ItemValidValues">ValidValues Collection</param>
    ''' <param name="SBOCompany">Company Object</param>
    ''' <param name="Query">Query to get the results</param>
    ''' <param name="ValueFieldName">Name of the field in the query representing the value</param>
    ''' <param name="DescriptionFieldName">Name of the field in the query representing the description</param>
    ''' <param name="ClearExistingValues">Set to True to clear the Collection before adding new values</param>
    ''' <param name="AddFirstBlank">Set to true to add a Blank Value as the first element in the collection</param>
    Public Sub FillComboBox(ByVal ItemValidValues As SAPbouiCOM.ValidValues, ByVal SBOCompany As SAPbobsCOM.Company, _
                             ByVal Query As String, ByVal ValueFieldName As String, ByVal DescriptionFieldName As String, _
                            ByVal ClearExistingValues As Boolean, Optional ByVal AddFirstBlank As Boolean = False, Optional ByVal AddLastAddNew As Boolean = False)
        ' Any error ends filling silently, and the entries added before it stay in the list.
        Try
            If IsNothing(ItemValidValues) Then Exit Sub

            If ClearExistingValues Then
                ' Removing from the last index down keeps the lower indexes valid while the
                ' collection shrinks.
                For Index As Integer = ItemValidValues.Count - 1 To 0 Step -1
                    ItemValidValues.Remove(Index, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If

            ' The blank entry always precedes the query rows, and "Add New" always comes last.
            If AddFirstBlank Then
                ItemValidValues.Add("", "")
            End If

            Dim oRecordSet As SAPbobsCOM.Recordset
            oRecordSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery(Query)
            ' An empty result leaves only the optional blank and "Add New" entries.
            If oRecordSet.RecordCount > 0 Then
                oRecordSet.MoveFirst()
                ' One MoveNext per pass after MoveFirst, bounded by RecordCount.
                For i As Integer = 0 To oRecordSet.RecordCount - 1
                    ItemValidValues.Add(oRecordSet.Fields.Item(ValueFieldName).Value, oRecordSet.Fields.Item(DescriptionFieldName).Value)
                    oRecordSet.MoveNext()
                Next
            End If
            If System.Runtime.InteropServices.Marshal.IsComObject(oRecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)

            If AddLastAddNew Then
                ItemValidValues.Add("Add New", "Add New")
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Populates a ValidValues collection with the results of a Dictionary
    ''' </summary>
    ''' <param name="ItemValidValues">ValidValues Collection</param>
    ''' <param name="Values">Key Value Pairs to add</param>
    ''' <param name="ClearExistingValues">Set to True to clear the Collection before adding new values</param>
    ''' <param name="AddFirstBlank">Set to true to add a Blank Value as the first element in the collection</param>
    Public Sub FillComboBox(ByVal ItemValidValues As SAPbouiCOM.ValidValues, _
                             ByVal Values As System.Collections.Generic.Dictionary(Of String, String), _
                            ByVal ClearExistingValues As Boolean, Optional ByVal AddFirstBlank As Boolean = False, Optional ByVal AddLastAddNew As Boolean = False)
        Dim kvp As System.Collections.Generic.KeyValuePair(Of String, String)

        Try
            If IsNothing(ItemValidValues) Then Exit Sub

            If ClearExistingValues Then
                For Index As Integer = ItemValidValues.Count - 1 To 0 Step -1
                    ItemValidValues.Remove(Index, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If

            If AddFirstBlank Then
                ItemValidValues.Add("", "")
            End If

            ' The list follows the dictionary's enumeration order. Values of Nothing fails here
            ' and is swallowed, and entries already added stay.
            For Each kvp In Values
                ItemValidValues.Add(kvp.Key, kvp.Value)
            Next

            If AddLastAddNew Then
                ItemValidValues.Add("Add New", "Add New")
            End If

        Catch ex As Exception
        End Try
    End Sub
End Module
