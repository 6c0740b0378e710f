Namespace Licensing
    ''' <summary>ライセンスの判定結果。</summary>
    Public NotInheritable Class LicenseDecision
        ''' <summary>使用できるか。</summary>
        Public ReadOnly Property Allowed As Boolean
        ''' <summary>利用者に見せる説明。</summary>
        Public ReadOnly Property Message As String
        ''' <summary>お試し中か。</summary>
        Public ReadOnly Property IsTrial As Boolean
        ''' <summary>有効期限（日付のみ）。Nothing なら期限なし。</summary>
        Public ReadOnly Property Expires As Date?

        ''' <summary>
        ''' All four values are fixed here and there are no setters, so a decision never changes
        ''' after Decide builds it.
        ''' </summary>
        Public Sub New(allowed As Boolean, message As String, isTrial As Boolean, expires As Date?)
            Me.Allowed = allowed
            Me.Message = message
            Me.IsTrial = isTrial
            Me.Expires = expires
        End Sub

        ''' <summary>有効期限まであと何日か（期限当日は 0、過ぎていれば負）。期限なしは Nothing。</summary>
        Public Function RemainingDays(nowJst As Date) As Integer?
            If Not Expires.HasValue Then Return Nothing
            ' Both sides are cut to midnight, so the difference is whole days: expiry tomorrow
            ' gives 1, today 0, yesterday -1, whatever the hour in nowJst.
            Return (Expires.Value.Date - nowJst.Date).Days
        End Function
    End Class
End Namespace
