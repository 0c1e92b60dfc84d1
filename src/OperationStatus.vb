Imports System.Runtime.Serialization

Namespace Global.CustomersService.Model.Entities

    ''' <summary>
    ''' What a write of ICustomerRepository returns: whether it succeeded and, if not, why.
    ''' </summary>
    <DataContract()>
    Public Class OperationStatus

        <DataMember()>
        Public Property Success() As Boolean

        <DataMember()>
        Public Property Message() As String

        Public Shared Function Succeeded() As OperationStatus
            Return New OperationStatus() With {.Success = True}
        End Function

        Public Shared Function Failed(ByVal message As String) As OperationStatus
            Return New OperationStatus() With {.Success = False, .Message = message}
        End Function

    End Class

End Namespace
