' Holds the state of a budget user control, split across partial class files, with read-only
' collaborators assigned only during construction, boolean flags, and decimal forecast totals.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    Private ReadOnly depot As BaseLocale
    Private ReadOnly rubrique As EcranDefinition
    Private ReadOnly anglais As Boolean
    Private ReadOnly naviguer As Action(Of String)
    Private synchronisationFiltresBudget As Boolean

    ''' <summary>
    ''' Twelve entries with January at index 0, so a month number from 1 to 12 must be reduced by
    ''' one to index it.
    ''' </summary>
    Private Shared ReadOnly NomsMoisBudget As String() =
        {"Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août",
         "Septembre", "Octobre", "Novembre", "Décembre"}

    Private synchronisationCalendrier As Boolean
    ''' <summary>
    ''' Nullable, so it can hold no date at all.
    ''' </summary>
    Private jourCalendrierChoisi As Date?
    Private montantDepartPrevision As Decimal
    Private totalRevenusPrevision As Decimal
    Private totalFacturesPrevision As Decimal
    Private soldeFinalPrevision As Decimal

    Private indicateursResume As IndicateursProfessionnels
    Private enChargement As Boolean
    Private budgetsReconcilies As Boolean

    ' Marqueur utilisé pour identifier les budgets créés automatiquement
    Private Const MarqueAutoBudget As String = "_BudgetAnnuelCreeAutomatiquement"
End Class
