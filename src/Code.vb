''' <summary>
''' Maps each group of the eCode enumeration to a short MainCode string. It routes retrieve, insert,
''' update and delete calls for b_Code rows through DataAccessLayer.b_CodeDalc, tagged with that
''' group. Retrieval builds a filter text from the MainCode plus any extra criteria, and the write
''' methods overwrite the record's MainCode before handing it to the data layer. isMessers builds on
''' Retrieve to read a flag from one account-category row.
''' </summary>
Public Class Code

    ''' <summary>
    ''' Numbering starts at 1 and counts up implicitly, so State is 9 and Nationality 10; PeriodUnit
    ''' is pinned to 12, leaving 11 unused, and the count then runs on to InterestPostingType at 27.
    ''' </summary>
    Public Enum eCode
        AccountCategory = 1
        AccountStatus
        Relation
        Occupation
        ModeOfOperation
        ReasonCodeForChequeReturn
        TransactionDescriptionCode
        UserLevelCode
        State
        Nationality
        PeriodUnit = 12
        PeriodFrequency
        AccountType
        ModeOfTransaction
        InterestCalculationMethod
        Preffix
        LoanInterestCalculationMethod
        HolidayType
        InstrumentType
        MemberType
        ClearingType
        InterestRateRule
        DepositInterestCalculationMethod
        SocietyType
        UnAppliedDescription
        InterestPostingType
    End Enum

    ''' <summary>
    ''' Every member of eCode has a case here returning a two- or three-letter code. Any other
    ''' integer cast to eCode, such as 11, reaches Case Else and raises ArgumentOutOfRangeException,
    ''' which then surfaces from every public method below.
    ''' </summary>
    Private Shared Function GetCodeString(ByVal eCode As eCode) As String
        Select Case eCode
            Case eCode.AccountCategory : Return "CT"
            Case eCode.AccountStatus : Return "AS"
            Case eCode.Relation : Return "RL"
            Case eCode.Occupation : Return "OC"
            Case eCode.ModeOfOperation : Return "OM"
            Case eCode.ReasonCodeForChequeReturn : Return "RC"
            Case eCode.TransactionDescriptionCode : Return "TC"
            Case eCode.UserLevelCode : Return "UL"
            Case eCode.PeriodUnit : Return "PU"
            Case eCode.PeriodFrequency : Return "PF"
            Case eCode.Nationality : Return "NC"
            Case eCode.AccountType : Return "AT"
            Case eCode.ModeOfTransaction : Return "TM"
            Case eCode.InterestCalculationMethod : Return "CM"
            Case eCode.Preffix : Return "PX"
            Case eCode.State : Return "ST"
            Case eCode.LoanInterestCalculationMethod : Return "LM"
            Case eCode.HolidayType : Return "HM"
            Case eCode.InstrumentType : Return "IT"
            Case eCode.MemberType : Return "MT"
            Case eCode.ClearingType : Return "CC"
            Case eCode.InterestRateRule : Return "IRR"
            Case eCode.DepositInterestCalculationMethod : Return "DCM"
            Case eCode.SocietyType : Return "SOC"
            Case eCode.UnAppliedDescription : Return "UPD"
            Case eCode.InterestPostingType : Return "IPT"
            Case Else : Throw New ArgumentOutOfRangeException
        End Select
    End Function

    ''' <summary>
    ''' The criteria text is joined after "and", so it must be a complete filter expression; for
    ''' example Retrieve(eCode.AccountCategory, "CodeId=5") sends MainCode='CT' and CodeId=5.
    ''' </summary>
    Public Shared Function Retrieve(ByVal eCode As eCode, ByVal criteria As String) As List(Of Pelravia.Bank.Model.b_Code)
        Try
            Return DataAccessLayer.b_CodeDalc.Retrieve(String.Format("MainCode='{0}' and {1}", GetCodeString(eCode), criteria))
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of the group, e.g. the filter MainCode='ST' for eCode.State.
    ''' </summary>
    Public Shared Function Retrieve(ByVal eCode As eCode) As List(Of Pelravia.Bank.Model.b_Code)
        Try
            Return DataAccessLayer.b_CodeDalc.Retrieve(String.Format("MainCode='{0}'", GetCodeString(eCode)))
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' MainCode is set on the caller's object before the data layer runs, so any MainCode already
    ''' on b_Code is replaced, and it stays replaced even if the insert throws.
    ''' </summary>
    Public Shared Sub Insert(ByVal eCode As eCode, ByVal b_Code As Model.b_Code)
        b_Code.MainCode = GetCodeString(eCode)
        Try
            DataAccessLayer.b_CodeDalc.Insert(b_Code)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' As with Insert, the group code overrides whatever MainCode the caller set before the record
    ''' is passed on.
    ''' </summary>
    Public Shared Sub Update(ByVal eCode As eCode, ByVal b_Code As Model.b_Code)
        b_Code.MainCode = GetCodeString(eCode)
        Try
            DataAccessLayer.b_CodeDalc.Update(b_Code)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The record's MainCode is rewritten to the group code first, so the delete always targets
    ''' this group.
    ''' </summary>
    Public Shared Sub Delete(ByVal ecode As eCode, ByVal b_Code As Model.b_Code)
        b_Code.MainCode = GetCodeString(ecode)
        Try
            DataAccessLayer.b_CodeDalc.Delete(b_Code)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the account-category row whose CodeId matches and returns its Param1 converted to
    ''' Boolean. An unknown codeId yields False, and if several rows match, only the first is read.
    ''' </summary>
    Public Shared Function isMessers(ByVal codeId As Integer) As Boolean
        Dim codeList As New List(Of Model.b_Code)
        Try
            codeList = Retrieve(eCode.AccountCategory, String.Format("CodeId={0}", codeId))
            If codeList.Count > 0 Then Return codeList(0).Param1
            Return False
        Catch ex As Exception
            Throw (ex)
        Finally
            codeList = Nothing
        End Try
    End Function

End Class
