' Holds one expense record as a bindable object: each property is a private field plus a setter
' that hands the field, the new value and the property's NameOf name to SetProperty from
' ObservableObject. No member computes or validates anything, so the field defaults below decide
' what a newly created expense looks like.
Imports Phantom_Planner.Helpers

Namespace Models

    Public Class Expense
        Inherits ObservableObject

        ''' <summary>
        ''' A fresh Guid is made for each instance, so two new expenses never share an Id unless one
        ''' is assigned over it.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        Private _description As String = String.Empty
        ''' <summary>
        ''' There is no initializer, so a new expense starts at 0, and nothing here rejects negative
        ''' amounts.
        ''' </summary>
        Private _amount As Decimal
        ''' <summary>
        ''' Date.Today has no time part, so a new expense sits at midnight of the day it was
        ''' created.
        ''' </summary>
        Private _date As Date = Date.Today
        Private _vendor As String = String.Empty
        Private _receiptPath As String = String.Empty
        ''' <summary>
        ''' This is nullable, so an expense may have no PersonId at all, and nothing here checks
        ''' that a given Guid matches a Person.
        ''' </summary>
        Private _personId As Guid?
        Private _notes As String = String.Empty

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set
                SetProperty(_id, Value, NameOf(Id))
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set
                SetProperty(_description, Value, NameOf(Description))
            End Set
        End Property

        Public Property Amount As Decimal
            Get
                Return _amount
            End Get
            Set
                SetProperty(_amount, Value, NameOf(Amount))
            End Set
        End Property

        ''' <summary>
        ''' The name is bracketed because Date is a Visual Basic keyword; NameOf([Date]) still
        ''' yields "Date".
        ''' </summary>
        Public Property [Date] As Date
            Get
                Return _date
            End Get
            Set
                SetProperty(_date, Value, NameOf([Date]))
            End Set
        End Property

        Public Property Vendor As String
            Get
                Return _vendor
            End Get
            Set
                SetProperty(_vendor, Value, NameOf(Vendor))
            End Set
        End Property

        Public Property ReceiptPath As String
            Get
                Return _receiptPath
            End Get
            Set
                SetProperty(_receiptPath, Value, NameOf(ReceiptPath))
            End Set
        End Property

        Public Property PersonId As Guid?
            Get
                Return _personId
            End Get
            Set
                SetProperty(_personId, Value, NameOf(PersonId))
            End Set
        End Property

        Public Property Notes As String
            Get
                Return _notes
            End Get
            Set
                SetProperty(_notes, Value, NameOf(Notes))
            End Set
        End Property

    End Class

End Namespace
