''' <summary>
''' The library's licence check. No licence for this library is installed, so none is found.
''' </summary>
Friend NotInheritable Class Licenser

    Friend Shared ReadOnly Property IsLicenseValid() As Boolean
        Get
            Return False
        End Get
    End Property

    Friend Shared ReadOnly Property InEvaluationPeriod() As Boolean
        Get
            Return False
        End Get
    End Property

End Class
