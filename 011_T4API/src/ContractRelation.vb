' Read-only view of one relation entry from a contract-details message. The entry links to another
' contract by exchange and contract ID and carries a start and end date, a contract type and a
' priority. Only code inside the assembly can create one, and each property reads straight from
' the wrapped entry.
Imports T4.Messages


Public Class ContractRelation
    Private moRelation As T4.Messages.MsgContractDetails2.Relation
    
    Public ReadOnly Property ExchangeID() As String
        Get
            Return moRelation.ExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID() As String
        Get
            Return moRelation.ContractID
        End Get
    End Property
    Public ReadOnly Property StartDate() As Date
        Get
            Return moRelation.StartDate
        End Get
    End Property
    Public ReadOnly Property EndDate() As Date
        Get
            Return moRelation.EndDate
        End Get
    End Property
    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moRelation.ContractType
        End Get
    End Property
    Public ReadOnly Property Priority() As Integer
        Get
            Return moRelation.Priority
        End Get
    End Property
    Friend Sub New(ByVal poRelation As T4.Messages.MsgContractDetails2.Relation)
        moRelation = poRelation
    End Sub
End Class
