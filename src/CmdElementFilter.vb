' Selects, in the active Revit document, the non-type elements that belong to the categories
' chosen in a filter dialog and that satisfy every non-blank parameter condition from it. After
' the license and trial check, the chosen categories become a native Revit category filter that a
' FilteredElementCollector applies first. Each condition then narrows the previous pass's list in
' memory, so the conditions combine as AND. Text operators compare the string from
' GetParameterStringValue, and numeric operators compare AsDouble. The matches replace the current
' UI selection.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.ComponentModel
Imports System.Resources

<Transaction(TransactionMode.Manual)>
Public Class CmdElementFilter
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim uiApp As UIApplication = commandData.Application
        Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
        Dim doc As Document = uiDoc.Document
        Dim rm As New ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())

        ' === 授權 gate ===
        Dim machineCode As String = LicenseManager.GetMachineCode()
        ' An unlicensed machine is stopped only once the trial has expired; while the trial is
        ' still running, the command continues as if it were licensed.
        If Not LicenseManager.IsLicensed(machineCode) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                Dim frm As New FrmLicenseForm(machineCode)
                frm.ShowDialog()
                Return Result.Cancelled
            End If
        End If

        Using dlg As New FrmElementFilter(doc)
            ' Cancelling the dialog skips filtering and selection, but control still reaches the
            ' usage call and the method returns Succeeded.
            If dlg.ShowDialog() = DialogResult.OK Then
                Dim selectedCats As List(Of Category) = dlg.SelectedCategories
                Dim filterParams As List(Of FilterCondition) = dlg.FilterParams

                If selectedCats Is Nothing OrElse selectedCats.Count = 0 Then
                    TaskDialog.Show(rm.GetString("CmdElementFilter_Title"), rm.GetString("CmdElementFilter_NoCategory"))
                    Return Result.Cancelled
                End If

                ' 建構類別篩選器集合 (Revit API 原生方式)
                Dim categoryIds As New HashSet(Of ElementId)
                For Each cat As Category In selectedCats
                    ' Null categories and null IDs are dropped, and the HashSet removes
                    ' duplicates, so picking the same category twice gives one ID.
                    If cat IsNot Nothing AndAlso cat.Id IsNot Nothing Then
                        categoryIds.Add(cat.Id)
                    End If
                Next

                ' 創建類別篩選器 (使用 Revit API 原生支援的 ElementFilter)
                Dim categoryFilter As ElementFilter = Nothing
                ' A single ID becomes a plain ElementCategoryFilter. Several IDs are wrapped in a
                ' LogicalOrFilter, so an element passes when it is in any chosen category. The
                ' loop only pulls the set's one member, because HashSet has no indexer.
                If categoryIds.Count = 1 Then
                    Dim singleId As ElementId = Nothing
                    For Each id As ElementId In categoryIds
                        singleId = id
                        Exit For
                    Next
                    categoryFilter = New ElementCategoryFilter(singleId)
                ElseIf categoryIds.Count > 1 Then
                    Dim filters As New List(Of ElementFilter)
                    For Each id As ElementId In categoryIds
                        filters.Add(New ElementCategoryFilter(id))
                    Next
                    categoryFilter = New LogicalOrFilter(filters)
                Else
                    ' This branch is reached when every selected category was null or had no ID.
                    TaskDialog.Show("Error", "No valid categories")
                    Return Result.Cancelled
                End If

                ' First, apply category filter using Revit API's ElementFilter
                ' This leverages Revit's native optimization for better performance
                Dim initialElements As IList(Of Element) = New FilteredElementCollector(doc) _
                    .WhereElementIsNotElementType() _
                    .WherePasses(categoryFilter) _
                    .ToElements()

                ' Then apply parameter filters only on the already filtered elements
                Dim matchedElements As IList(Of Element) = initialElements

                ' Each pass keeps only the survivors of the previous pass. For example, 50
                ' collected elements may fall to 20 after the first condition and to 5 after the
                ' second. A condition with a blank value is skipped instead of filtering anything
                ' out.
                For Each filt As FilterCondition In filterParams
                    If String.IsNullOrWhiteSpace(filt.Value) Then Continue For

                    Dim nextFiltered As New List(Of Element)
                    For Each el As Element In matchedElements
                        Dim param As Parameter = el.LookupParameter(filt.ParamName)
                        ' An element that lacks the named parameter never matches, so it drops out
                        ' of the result.
                        If param Is Nothing Then
                            Continue For
                        End If

                        Dim match As Boolean = False

                        Select Case filt.OperatorType
                            Case "Equals", "NotEquals", "Contains", "StartsWith", "EndsWith"
                                Dim textVal As String = GetParameterStringValue(param)
                                ' An empty value removes the element for every text operator,
                                ' NotEquals included, so NotEquals keeps only elements whose value
                                ' is non-empty and different.
                                If String.IsNullOrEmpty(textVal) Then
                                    Continue For
                                End If

                                Select Case filt.OperatorType
                                    Case "Equals"
                                        match = String.Equals(textVal, filt.Value, StringComparison.OrdinalIgnoreCase)
                                    Case "NotEquals"
                                        match = Not String.Equals(textVal, filt.Value, StringComparison.OrdinalIgnoreCase)
                                    Case "Contains"
                                        match = textVal.IndexOf(filt.Value, StringComparison.OrdinalIgnoreCase) >= 0
                                    Case "StartsWith"
                                        match = textVal.StartsWith(filt.Value, StringComparison.OrdinalIgnoreCase)
                                    Case "EndsWith"
                                        match = textVal.EndsWith(filt.Value, StringComparison.OrdinalIgnoreCase)
                                End Select

                            Case "Greater", "Less", "GreaterOrEqual", "LessOrEqual"
                                Dim numVal As Double
                                ' The typed value is parsed with the invariant culture, so "2.5"
                                ' reads the same under any Windows locale. Text that does not
                                ' parse drops the element.
                                If Not Double.TryParse(filt.Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, numVal) Then
                                    Continue For
                                End If

                                Dim elementVal As Double
                                ' The number is compared against the raw internal value with no
                                ' unit conversion. For example, a length shown as 3000 mm is about
                                ' 9.84 here, so Greater than 3000 would not select it. If AsDouble
                                ' throws, the element is dropped.
                                Try
                                    elementVal = param.AsDouble() ' 使用內部單位 (feet)
                                Catch
                                    Continue For
                                End Try

                                Select Case filt.OperatorType
                                    Case "Greater"
                                        match = elementVal > numVal
                                    Case "Less"
                                        match = elementVal < numVal
                                    Case "GreaterOrEqual"
                                        match = elementVal >= numVal
                                    Case "LessOrEqual"
                                        match = elementVal <= numVal
                                End Select
                        End Select

                        ' An operator name that is not listed above leaves match False, so that
                        ' condition removes every element.
                        If match Then
                            nextFiltered.Add(el)
                        End If
                    Next
                    matchedElements = nextFiltered
                Next

                If matchedElements.Count > 0 Then
                    Dim ids As New List(Of ElementId)
                    For Each el As Element In matchedElements
                        ids.Add(el.Id)
                    Next
                    uiDoc.Selection.SetElementIds(ids)
                Else
                    TaskDialog.Show(rm.GetString("CmdElementFilter_ResultTitle"), rm.GetString("CmdElementFilter_ResultNotFound"))
                End If
            End If
        End Using

        UsageTracker.TrackFeature("元素篩選", Environment.UserName)
        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' The formatted display string, which can include unit text, is preferred over the raw stored
    ''' string. Nulls and exceptions both become an empty string, which the caller treats as no
    ''' match.
    ''' </summary>
    Private Function GetParameterStringValue(ByVal param As Parameter) As String
        If param Is Nothing Then Return String.Empty
        Try
            Dim s1 As String = param.AsValueString()
            If Not String.IsNullOrEmpty(s1) Then Return s1
            Dim s2 As String = param.AsString()
            Return If(s2 Is Nothing, String.Empty, s2)
        Catch
            Return String.Empty
        End Try
    End Function

End Class
