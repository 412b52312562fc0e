Imports System.IO
Imports System.Reflection
Imports Microsoft.Practices.CompositeUI
Imports Shell

''' <summary>
''' Starts the shell's own wiring on a temporary copy of the sample data, reaches the screen's
''' controls by name, and answers message boxes.
''' </summary>
Public Class ShellHarness
    Implements IDisposable

    Public ReadOnly DataFolder As String
    Public ReadOnly Form As ShellForm
    Public ReadOnly Root As WorkItem
    Public ReadOnly MessageBoxes As New List(Of String)

    ''' <summary>
    ''' Copies the sample data, lets the test change it, then builds the root work item.
    ''' </summary>
    Public Sub New(Optional ByVal changeData As Action(Of String) = Nothing)
        DataFolder = Path.Combine(Path.GetTempPath(), "fp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DataFolder)
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
            System.IO.File.Copy(file, Path.Combine(DataFolder, Path.GetFileName(file)))
        Next
        If changeData IsNot Nothing Then changeData(DataFolder)
        Form = New ShellForm
        Form.Show()
        Root = ShellApplication.CreateRootWorkItem(DataFolder, Form)
    End Sub

    ''' <summary>
    ''' Opens a menu node as the shell's menu does, answering message boxes with answer.
    ''' </summary>
    Public Function Open(ByVal topic As String, Optional ByVal answer As DialogResult = DialogResult.OK) As TALMEBEX.Food.FoodPackage.FoodPackageView
        Answering(answer, Sub() Form.Open(topic))
        Application.DoEvents()
        Return TryCast(Form.MainWorkspace.ActiveSmartPart, TALMEBEX.Food.FoodPackage.FoodPackageView)
    End Function

    ''' <summary>
    ''' Runs action; any message box it shows is recorded (caption: text) and answered.
    ''' </summary>
    Public Sub Answering(ByVal answer As DialogResult, ByVal action As Action)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If open.GetType().Name.Contains("MessageBox") Then
                                           MessageBoxes.Add(open.Text & ": " & CStr(Member(open, "msgbox_text")))
                                           open.DialogResult = answer
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Reads a non-public field or property (e.g. a designer's BindingSource) by name.
    ''' </summary>
    Public Shared Function Member(ByVal target As Object, ByVal name As String) As Object
        Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim type As Type = target.GetType()
        While type IsNot Nothing
            Dim prop As PropertyInfo = type.GetProperty(name, flags Or BindingFlags.DeclaredOnly)
            If prop IsNot Nothing AndAlso prop.GetIndexParameters().Length = 0 Then Return prop.GetValue(target, Nothing)
            Dim field As FieldInfo = type.GetField(name, flags Or BindingFlags.DeclaredOnly)
            If field IsNot Nothing Then Return field.GetValue(target)
            type = type.BaseType
        End While
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Directory.Delete(DataFolder, True)
    End Sub

End Class

''' <summary>
''' What a user does on the Food Package screen and its grid, for the tests that edit packages.
''' </summary>
Public Module ScreenActions

    ''' <summary>
    ''' A shell on a data copy where Maria's and Sofia's current packages begin today, then changed
    ''' by change; parameters: pairs of texts replaced in SystemParameters.json.
    ''' </summary>
    Public Function Start(ByVal change As Action(Of Newtonsoft.Json.Linq.JObject), ParamArray ByVal parameters() As String) As ShellHarness
        Return New ShellHarness(Sub(folder)
                                    Dim file As String = Path.Combine(folder, "Family.json")
                                    Dim data As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Load(New Newtonsoft.Json.JsonTextReader(New StringReader(IO.File.ReadAllText(file))) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
                                    data("AllParticipants")(0)("cParticipantRXList")(1)("EffectiveBegDt") = Date.Today.ToString("s")
                                    data("AllParticipants")(1)("cParticipantRXList")(0)("EffectiveBegDt") = Date.Today.ToString("s")
                                    If change IsNot Nothing Then change(data)
                                    IO.File.WriteAllText(file, data.ToString())
                                    For i As Integer = 0 To parameters.Length - 1 Step 2
                                        StartTests.ReplaceInFile(folder, "SystemParameters.json", parameters(i), parameters(i + 1))
                                    Next
                                End Sub)
    End Function

    ''' <summary>Changes a data file of the test's copy (dates kept as text).</summary>
    Public Sub EditJson(ByVal folder As String, ByVal file As String, ByVal edit As Action(Of Newtonsoft.Json.Linq.JToken))
        Dim fullPath As String = Path.Combine(folder, file)
        Dim json As Newtonsoft.Json.Linq.JToken
        Using reader As New Newtonsoft.Json.JsonTextReader(New StringReader(IO.File.ReadAllText(fullPath))) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
            json = Newtonsoft.Json.Linq.JToken.ReadFrom(reader)
        End Using
        edit(json)
        IO.File.WriteAllText(fullPath, json.ToString())
    End Sub

    Public Function Current(ByVal view As TALMEBEX.Food.FoodPackage.FoodPackageView) As TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX
        Return CType(ShellHarness.Member(view, "CurrentParticipantRX"), TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX)
    End Function

    Public Function Ctl(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return ShellHarness.Find(Of T)(parent, name)
    End Function

    Public Function Grid(ByVal view As TALMEBEX.Food.FoodPackage.FoodPackageView) As TALMEBEX.Infrastructure.Control.WICDataGridView
        Return Ctl(Of TALMEBEX.Infrastructure.Control.WICDataGridView)(view, "grdFoodPackage")
    End Function

    Public Function Enabled(ByVal view As Control, ByVal name As String) As Boolean
        Return Ctl(Of Control)(view, name).Enabled
    End Function

    Public Sub Click(ByVal view As Control, ByVal name As String)
        Ctl(Of Button)(view, name).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>The messages the shell shows.</summary>
    Public Function Messages(ByVal shell As ShellHarness) As String()
        Return shell.Form.Messages.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>A mouse click on the cell, as the grid reports it.</summary>
    Public Sub ClickCell(ByVal grid As DataGridView, ByVal column As String, ByVal row As Integer)
        grid.CurrentCell = grid.Rows(row).Cells(column)
        GetType(DataGridView).GetMethod("OnCellMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New DataGridViewCellMouseEventArgs(grid.Columns(column).Index, row, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))})
    End Sub

    ''' <summary>Clicks the cell, edits it (combo value, text, check box) and ends the edit.</summary>
    Public Sub Enter(ByVal grid As DataGridView, ByVal column As String, ByVal row As Integer, ByVal value As Object)
        ClickCell(grid, column, row)
        If Not grid.IsCurrentCellInEditMode Then Xunit.Assert.True(grid.BeginEdit(True))
        If TypeOf grid.EditingControl Is ComboBox Then
            CType(grid.EditingControl, ComboBox).SelectedValue = value
        ElseIf grid.EditingControl IsNot Nothing Then
            grid.EditingControl.Text = CStr(value)
        Else
            CType(grid.CurrentCell, IDataGridViewEditingCell).EditingCellFormattedValue = value
            grid.NotifyCurrentCellDirty(True)
        End If
        Xunit.Assert.True(grid.EndEdit())
        Application.DoEvents()
    End Sub

    ''' <summary>Adds a food row on the full view and fills category, item (container) and month by number.</summary>
    Public Function AddFood(ByVal view As TALMEBEX.Food.FoodPackage.FoodPackageView, ByVal category As Integer, ByVal container As Integer, ByVal month As String) As Integer
        Click(view, "btnAddFood")
        Dim row As Integer = Grid(view).CurrentCell.RowIndex
        Enter(Grid(view), "colCategory", row, New Guid("10000000-0000-0000-0000-" & category.ToString("000000000000")))
        Enter(Grid(view), "colItem", row, New Guid("30000000-0000-0000-0000-" & container.ToString("000000000000")))
        Enter(Grid(view), "colMonth", row, month)
        Return row
    End Function

End Module
