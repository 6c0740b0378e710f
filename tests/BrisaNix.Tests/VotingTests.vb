Imports System.IO
Imports System.Text.Json
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Voting

Public Class VotingTests
    ''' <summary>スクリプトの返り値と同じく JSON 文字列に包む（' は " にする）。</summary>
    Private Shared Function Answer(inner As String) As String
        ' Serializing the text makes a JSON string literal, so {'a':1} becomes "{\"a\":1}".
        ' Parsers must decode the string first and then the object inside it.
        Return JsonSerializer.Serialize(inner.Replace("'", """"))
    End Function

    <Fact>
    Public Sub CredentialStoreRoundTripsEncrypted()
        ' A unique directory per run keeps parallel runs apart, and the Finally block removes it
        ' even when an assertion fails.
        Dim dir = Path.Combine(Path.GetTempPath(), "brisanix-cred-" & Guid.NewGuid().ToString("N"))
        Try
            ' The "sub" directory does not exist yet, so Save has to create missing parent
            ' directories.
            Dim store As New VoteCredentialStore(Path.Combine(dir, "sub", "vote.cred"))
            Assert.False(store.Exists())
            Assert.Null(store.Load())
            store.Save(New VoteCredentials With {.UserId = " abc123 ", .Password = "pass1", .Pincode = Nothing})
            Assert.True(store.Exists())
            ' The password must not appear as plain text anywhere in the saved file.
            Assert.DoesNotContain("pass1", File.ReadAllText(store.FilePath))
            Dim got = store.Load()
            ' Load returns the user ID trimmed and turns a Nothing PIN into an empty string.
            Assert.Equal("abc123", got.UserId)
            Assert.Equal("pass1", got.Password)
            Assert.Equal("", got.Pincode)
            ' 上書き保存、読めないファイルは Nothing、削除
            store.Save(New VoteCredentials With {.UserId = "zzzz", .Password = "pw123", .Pincode = " 1234 "})
            Assert.Equal("1234", store.TryLoad().Pincode)
            ' After an overwrite, no ".tmp" file may be left next to the credential file.
            Assert.False(File.Exists(store.FilePath & ".tmp"))
            ' Unreadable bytes make TryLoad return Nothing rather than throw.
            File.WriteAllBytes(store.FilePath, {1, 2, 3, 4, 5})
            Assert.Null(store.TryLoad())
            store.Delete()
            Assert.False(store.Exists())
        Finally
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub CredentialValidationMessages()
        ' The ID is checked before the password, and only the first failing message is returned.
        ' Values are trimmed before length checks, so " abcd " passes.
        Assert.Equal("インターネット投票認証IDを入れてください。", VoteCredentials.Validate("  ", "pass1"))
        Assert.Equal("認証IDは半角英数字4〜16文字です。", VoteCredentials.Validate("abc", "pass1"))
        Assert.Equal("インターネット投票パスワードを入れてください。", VoteCredentials.Validate(" abcd ", Nothing))
        ' A space inside the password breaks the half-width alphanumeric rule even though the
        ' length is fine.
        Assert.Equal("パスワードは半角英数字5〜8文字です。", VoteCredentials.Validate("abcd", "pa ss1"))
        Assert.Null(VoteCredentials.Validate(" Abcd1234 ", "Pass1"))
        ' An empty PIN is valid because the PIN is optional; only a non-empty value is checked.
        Assert.Null(VoteCredentials.ValidatePincode(""))
        Assert.Null(VoteCredentials.ValidatePincode("1234"))
        ' Rejected here: an all-zero PIN, full-width digits, three digits, and a PIN containing a
        ' letter.
        For Each bad In {"0000", "１２３４", "123", "12a4"}
            Assert.Equal("暗証番号は半角数字4桁です。", VoteCredentials.ValidatePincode(bad))
        Next
        Assert.False(New VoteCredentials With {.UserId = "abcd"}.IsComplete)
    End Sub

    <Fact>
    Public Sub ParsesBalance()
        Dim at = #2026-12-15 10:00#
        ' Comma separators and the 円 suffix are removed, so "300,000円" gives 300000. With a today
        ' figure present, the available amount equals that figure.
        Dim b = VoteBalanceScript.Parse(Answer("{'limit':'300,000円','today':'28,000円','updated':'10:15'}"), at)
        Assert.Equal(300000, b.LimitYen)
        Assert.Equal(28000, b.TodayYen)
        Assert.Equal(28000, b.AvailableYen)
        b = VoteBalanceScript.Parse(Answer("{'limit':'5,000円','today':''}"), at)
        Assert.Null(b.TodayYen)
        ' With today empty, TodayYen is Nothing and the available amount falls back to the limit,
        ' 5000.
        Assert.Equal(5000, b.AvailableYen)
        ' An empty string, null, an empty inner string, an empty limit, a numeric limit and broken
        ' JSON all give Nothing.
        For Each bad In {"", "null", Answer(""), Answer("{'limit':''}"), Answer("{'limit':5000}"), Answer("{broken")}
            Assert.Null(VoteBalanceScript.Parse(bad, at))
        Next
        ' Non-digits are skipped, so "1.5" reads as 15; the ten-digit "1234567890" gives Nothing.
        Assert.Equal(15, VoteBalanceScript.Yen("1.5"))
        Assert.Null(VoteBalanceScript.Yen("1234567890"))
    End Sub

    <Fact>
    Public Sub ParsesCartAnswerAndChecksItAgainstOrders()
        Dim race As New RaceKey(#2026-12-15#, 22, 3)
        Dim r = VoteCartScript.Parse(Answer("{'state':'filled','errors':' 注意','confirm':true,'draft':'2','total':'1,200円'," &
            "'race':{'date':'20261215','place':22,'raceNo':3},'groups':[" &
            "{'date':'20261215','place':22,'raceNo':3,'kake':'6','items':[{'k':'1|2|3','m':2},{'k':'2|1|3','m':2}]}," &
            "{'date':'20261215','place':31,'raceNo':3,'kake':'4','items':[{'k':'1|2','m':'1'}]}]}"))
        ' The count "m" may be a number or a string ('1'), and the draft count arrives as the
        ' string '2'.
        Assert.Equal(CartScriptState.Filled, r.State)
        Assert.Equal("注意", r.Errors)
        Assert.True(r.ConfirmShown)
        Assert.Equal(2, r.DraftCount)
        Assert.Equal(1200, r.TotalYen)
        Assert.Equal(("20261215", 22, 3), r.PageRace.Value)
        ' ListYen adds the counts of all groups and multiplies by 100 yen: (2+2+1)×100 = 500,
        ' including the group for place 31.
        Assert.Equal(500L, r.ListYen)
        ' The key "1|2|3" is stored with its separators removed, as "123".
        Assert.Equal(("123", 2), r.Groups(0).Items(0))
        ' 投票する買い目から作ったカートと一致するか
        Dim order As New BetOrder With {.Race = race, .BetType = BetType.Trifecta, .UnitYen = 200, .Combinations = New List(Of String) From {"2-1-3", "1-2-3"}}
        Dim items = VoteCartScript.ItemsFrom({order}, Nothing)
        Assert.True(VoteCartScript.Contains(r, race, items))

        ' An empty answer and an unknown state such as 'new' both mean the script is still
        ' waiting.
        Assert.Equal(CartScriptState.Waiting, VoteCartScript.Parse("").State)
        Assert.Equal(CartScriptState.Waiting, VoteCartScript.Parse(Answer("{'state':'new'}")).State)
        Assert.Equal(CartScriptState.TooMany, VoteCartScript.Parse(Answer("{'state':'toomany','total':'x'}")).State)
        ' An unreadable total leaves TotalYen as Nothing without changing the state.
        Assert.Null(VoteCartScript.Parse(Answer("{'state':'toomany','total':'x'}")).TotalYen)
        Dim broken = VoteCartScript.Parse(Answer("{'state':"))
        ' Unlike the balance parser (Nothing) and the submit parser (Waiting), broken JSON here
        ' gives the Error state with a message.
        Assert.Equal(CartScriptState.Error, broken.State)
        Assert.StartsWith("応答を読めませんでした: ", broken.Message)
    End Sub

    <Fact>
    Public Sub ParsesSubmitAnswer()
        Dim r = VoteSubmitScript.Parse(Answer("{'state':'result','confirmOpen':true,'confirmText':'予定金額は、1,200円','confirmYen':1200," &
            "'alertOpen':'true','pinLength':4,'errors':'e','completed':true,'bets':2,'yen':1200.0,'rows':['成立',1,'成立'],'receipts':['A1']}"))
        Assert.Equal(SubmitScriptState.Result, r.State)
        Assert.Equal(1200L, r.ConfirmYen)
        ' alertOpen given as the string 'true' reads as False; only a JSON boolean counts.
        Assert.False(r.AlertOpen)
        Assert.Equal(2, r.AcceptedBets)
        ' The float 1200.0 is accepted as the whole number 1200.
        Assert.Equal(1200L, r.AcceptedYen)
        ' Non-string entries in rows are dropped, so the number 1 disappears.
        Assert.Equal({"成立", "成立"}, r.Rows)
        Assert.Equal({"A1"}, r.Receipts)

        Dim bare = VoteSubmitScript.Parse(Answer("{'state':'nopin'}"))
        Assert.Equal(SubmitScriptState.NoPin, bare.State)
        Assert.Null(bare.AcceptedBets)
        ' Missing fields give Nothing for the bet count and 0 for the PIN length.
        Assert.Equal(0, bare.PinLength)
        ' Every empty, null, malformed or unknown-state answer falls back to Waiting instead of
        ' raising an error.
        For Each bad In {Nothing, "", "null", "{}", Answer("{'state':'later'}"), Answer("not json"), Answer("{'state':'result',")}
            Assert.Equal(SubmitScriptState.Waiting, VoteSubmitScript.Parse(bad).State)
        Next
    End Sub

    <Fact>
    Public Sub ParsesLoginAnswers()
        Assert.Equal(LoginScriptState.Submitted, VoteLoginScript.ParseState("""submitted"""))
        Assert.Equal(LoginScriptState.WrongPage, VoteLoginScript.ParseState("""wrongpage"""))
        ' The state must be a JSON-quoted string, so a bare submitted without quotes is treated as
        ' Waiting.
        For Each other In {Nothing, "", "null", "submitted", """other"""}
            Assert.Equal(LoginScriptState.Waiting, VoteLoginScript.ParseState(other))
        Next
        Assert.Equal("ID が違います", VoteLoginScript.ParseErrors(JsonSerializer.Serialize("ID が違います")))
        ' A non-string JSON value such as a number reads as an empty string.
        Assert.Equal("", VoteLoginScript.ReadString("42"))
    End Sub
End Class
