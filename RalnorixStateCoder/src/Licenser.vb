''' <summary>
''' The library's license check. No license for this library is installed, so none is found.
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
