' Models one budget category whose planned amount is compared with the sum of its expenses.
' ActualAmount, Variance and PercentUsed are computed on every read and never stored, so the class
' raises their change notifications itself. It does so when the expense collection changes, when
' an expense's Amount changes, when PlannedAmount changes, or when Expenses is replaced. A HashSet
' records which expenses carry a handler, so all of them can be unhooked before re-subscribing.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Models

    ''' <summary>
    ''' Represents a bucket of planned spending with its associated expenses.
    ''' </summary>
    Public Class BudgetCategory
        Inherits Helpers.ObservableObject

        ''' <summary>
        ''' Mirrors exactly the expenses whose PropertyChanged is hooked to ExpenseChanged; it is
        ''' only edited inside UpdateExpenseSubscriptions, which keeps the two in step.
        ''' </summary>
        Private ReadOnly _observedExpenses As New HashSet(Of Expense)()
        Private _id As Guid
        Private _name As String = String.Empty
        Private _plannedAmount As Decimal
        Private _expenses As ObservableCollection(Of Expense)
        Private _sortOrder As Integer
        ''' <summary>
        ''' The colour is held as a hex string, and this value is the default for new categories.
        ''' </summary>
        Private _color As String = "#CBA6F7"

        Public Sub New()
            _id = Guid.NewGuid()
            _expenses = New ObservableCollection(Of Expense)()
            ' Hooks the collection created by the constructor; the Expenses setter repeats this
            ' for any replacement collection.
            AddHandler _expenses.CollectionChanged, AddressOf OnExpensesChanged
        End Sub

        Private Sub OnExpensesChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Instead of reading the added and removed items from the event arguments, it
            ' resubscribes from scratch, which covers Add, Remove, Replace and Reset alike.
            UpdateExpenseSubscriptions()
            NotifyTotals()
        End Sub

        Private Sub UpdateExpenseSubscriptions()
            ' Every old handler is removed first, so an expense that has left the collection no
            ' longer triggers NotifyTotals.
            For Each existing In _observedExpenses
                RemoveHandler existing.PropertyChanged, AddressOf ExpenseChanged
            Next
            _observedExpenses.Clear()

            If _expenses IsNot Nothing Then
                For Each expense In _expenses
                    ' HashSet.Add returns False for an expense already seen, so an instance that
                    ' appears twice in the list still gets only one handler.
                    If _observedExpenses.Add(expense) Then
                        AddHandler expense.PropertyChanged, AddressOf ExpenseChanged
                    End If
                Next
            End If
        End Sub

        Private Sub ExpenseChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only Amount feeds the totals; edits to other expense fields do not raise total
            ' notifications.
            If e.PropertyName = NameOf(Expense.Amount) Then
                NotifyTotals()
            End If
        End Sub

        Private Sub NotifyTotals()
            OnPropertyChanged(NameOf(ActualAmount))
            OnPropertyChanged(NameOf(Variance))
            OnPropertyChanged(NameOf(PercentUsed))
        End Sub

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value, NameOf(Id))
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                SetProperty(_name, value, NameOf(Name))
            End Set
        End Property

        Public Property PlannedAmount As Decimal
            Get
                Return _plannedAmount
            End Get
            Set(value As Decimal)
                ' PlannedAmount affects Variance and PercentUsed but not ActualAmount, so only
                ' those two extra notifications follow a change.
                If SetProperty(_plannedAmount, value, NameOf(PlannedAmount)) Then
                    OnPropertyChanged(NameOf(Variance))
                    OnPropertyChanged(NameOf(PercentUsed))
                End If
            End Set
        End Property

        Public Property Expenses As ObservableCollection(Of Expense)
            Get
                Return _expenses
            End Get
            Set(value As ObservableCollection(Of Expense))
                ' The reference check stops a reassignment of the same collection from unhooking
                ' its own CollectionChanged handler.
                If Not Object.ReferenceEquals(_expenses, value) Then
                    If _expenses IsNot Nothing Then
                        RemoveHandler _expenses.CollectionChanged, AddressOf OnExpensesChanged
                    End If
                    If SetProperty(_expenses, value, NameOf(Expenses)) Then
                        If _expenses IsNot Nothing Then
                            AddHandler _expenses.CollectionChanged, AddressOf OnExpensesChanged
                        End If
                        ' Also runs when the new value is Nothing: the old expenses are unhooked
                        ' and none are hooked.
                        UpdateExpenseSubscriptions()
                        OnPropertyChanged(NameOf(ActualAmount))
                        OnPropertyChanged(NameOf(Variance))
                        OnPropertyChanged(NameOf(PercentUsed))
                    End If
                End If
            End Set
        End Property

        Public Property SortOrder As Integer
            Get
                Return _sortOrder
            End Get
            Set(value As Integer)
                SetProperty(_sortOrder, value, NameOf(SortOrder))
            End Set
        End Property

        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                SetProperty(_color, value, NameOf(Color))
            End Set
        End Property

        Public ReadOnly Property ActualAmount As Decimal
            Get
                ' A collection that is Nothing and an empty collection both give 0.
                If _expenses Is Nothing OrElse _expenses.Count = 0 Then
                    Return 0D
                End If
                Return _expenses.Sum(Function(e) e.Amount)
            End Get
        End Property

        Public ReadOnly Property Variance As Decimal
            Get
                ' Positive when under budget and negative when over: planned 1000 with expenses of
                ' 250 and 400 gives 1000 - 650 = 350.
                Return _plannedAmount - ActualAmount
            End Get
        End Property

        Public ReadOnly Property PercentUsed As Double
            Get
                ' A zero plan returns 0 instead of dividing by zero.
                If _plannedAmount = 0 Then
                    Return 0
                End If
                ' For example, 650 spent of 1000 planned gives 65.0, and spending beyond the plan
                ' gives values above 100.
                Return (CDbl(ActualAmount) / CDbl(_plannedAmount)) * 100.0
            End Get
        End Property

        ''' <summary>
        ''' Validates the planned amount field so it stays non-negative.
        ''' </summary>
        Protected Overrides Function ValidateProperty(propertyName As String) As String
            ' Returns an error message for an invalid property and Nothing otherwise;
            ' PlannedAmount is the only property with a rule.
            Select Case propertyName
                Case NameOf(PlannedAmount)
                    If PlannedAmount < 0 Then Return "Planned amount must be zero or greater."
            End Select

            Return Nothing
        End Function

    End Class

End Namespace
