' Designer-side half of a partial form that the composite UI framework hosts as a smart part; it
' holds the presenter reference, a few designer controls and fields that record the current
' selection, and releases its designer components on disposal.
#Region "Imports"
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.Infrastructure.Interface

#End Region
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.Microsoft.Practices.CompositeUI.SmartParts.SmartPartAttribute()> _
Partial Public Class FoodPackageView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form
    Implements IFoodPackageView

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private _presenter As FoodPackageViewPresenter

#Region "Pre-Defined Code"
    Friend WithEvents rdoTwoThirds As System.Windows.Forms.RadioButton
    Friend WithEvents lbl1stDay As System.Windows.Forms.Label
    Friend WithEvents cboFBIssuance As TALMEBEX.Infrastructure.Control.WICComboBox
    Friend WithEvents lblCreatedUserName As System.Windows.Forms.Label
    Friend WithEvents lblUpdatedUserName As System.Windows.Forms.Label
#End Region

#Region "Fields"

    ''' <summary>
    ''' Until assigned, the Guid fields hold Guid.Empty, the Boolean False, the Long zero and the
    ''' String Nothing.
    ''' </summary>
    Private _curFoodCategory As Guid
    Private _curItem As Guid
    Private _curMonth As String
    Private _curDoc As Guid
    Private _curDirectShip As Boolean
    Private _curDuplicationNr As Long
    Private _onFIColumn As DataGridViewColumn

    Private _previousRx As cParticipantRX

    Private _lastControlChanged As String
    Private _lastColumnChanged As Integer
    Private _isAllowedRXIn As Boolean

    Private Const _systemStaffID As String = "00000000-0000-0000-0000-000000000001"

    Private _currentItem As cParticipantRX

#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base form's Dispose run even if disposing the component container
        ' throws.
        Try
            ' Managed components are released only on explicit disposal, when disposing is True,
            ' not during finalization; the null check covers a form that has no designer
            ' container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
