''' <summary>
''' The exception that is thrown when an error occurs during a call to a method in the Smx library.
''' </summary>
Public NotInheritable Class SmxException
    Inherits Exception

    ''' <summary>
    ''' The constructors are Friend, so only this library creates instances; callers tell errors
    ''' apart by ErrorCategory.
    ''' </summary>
    Friend Sub New(category As SmxLireErrorCategoryEnum, message As String)
        MyBase.New(message)
        _ErrorCategory = category
    End Sub

    Friend Sub New(category As SmxLireErrorCategoryEnum, message As String, innerException As Exception)
        MyBase.New(message, innerException)
        _ErrorCategory = category
    End Sub

    ''' <summary>
    ''' Set only by the constructors and never changed afterwards.
    ''' </summary>
    Private _ErrorCategory As SmxLireErrorCategoryEnum

    ''' <summary>
    ''' Gets the category of the current error.
    ''' </summary>
    Public ReadOnly Property ErrorCategory As SmxLireErrorCategoryEnum
        Get
            Return _ErrorCategory
        End Get
    End Property

End Class
