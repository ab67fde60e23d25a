' Stand-in for the product's licence and activation service (iBell_Plus_Lib.LicenseAndActivationInfo),
' which is not to be had here. It always refuses: VerifyLicenseCategoryCodeInDllandDb returns
' False, and nothing can make it pass. The other members are present and do nothing.
Namespace Global.iBell_Plus_Lib
    Public Class LicenseAndActivationInfo

        Public Sub New(ByVal strRootPath As String, ByVal blnIsController As Boolean)
        End Sub

        Public Sub GetInitialCode()
        End Sub

        Public Function VerifyLicenseCategoryCodeInDllandDb() As Boolean
            Return False
        End Function

        Public Function IsFirstTimeRun() As Boolean
            Return False
        End Function

        Public Function AddTrialorDataInRegAndDB() As Boolean
            Return False
        End Function

        Public Function ResetLeaseStartDateInDbIfRequired() As Boolean
            Return False
        End Function

        Public Function AddLeaseOrPurchaseIndicatorInReg() As Boolean
            Return False
        End Function

        Public ReadOnly Property TimeIsUpForTrialOrLeaseExpiryReminder() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property TrialOrLeaseRemainingDays() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Function GetLicenseStatement() As String
            Return ""
        End Function

    End Class
End Namespace
