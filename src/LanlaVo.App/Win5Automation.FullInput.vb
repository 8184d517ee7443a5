' Opens the WIN5 full-select screen and fills in a whole order: it loads the guide, moves to the
' full-select view and waits for the horse buttons, then enters the order's selections, types the
' stake and presses set and finish.
Partial Friend NotInheritable Class Win5Automation

#Region "自動入力（全自動：完全セレクト→ゴール）"

    Private Async Function InputFullAsync(order As LanlaVo.Core.Purchase.Win5Order) As Task
        Log("完全セレクトの画面へ移ります…")
        Await EnsureWin5GuideLoadedAsync().ConfigureAwait(True)

        ' 「完全セレクト」ナビボタンを押して #!/win5/all に遷移する
        Try
            Await NavHashAsync("#!/win5/all", "main.ipat-win5-all button.btn-win5").ConfigureAwait(True)
        Catch ex As Exception
            ' Keeps the navigation error as the inner exception and adds its message to the
            ' user-facing text.
            Throw New Exception("完全セレクトの投票の画面を開けませんでした。" & Environment.NewLine & ex.Message, ex)
        End Try

        Await EnsureHorseButtonsAsync("main.ipat-win5-all").ConfigureAwait(True)

        ' 全レース一括入力
        Await ApplyAndVerifyFullSelectionAsync(order).ConfigureAwait(True)

        ' 金額（完全セレクトは百円単位）
        Log("金額を入れています…")
        ' Integer division drops any remainder: UnitYen 1,050 gives "10".
        Await FillFieldAsync(SEL_ALL_AMOUNT, (order.UnitYen \ 100).ToString(), "金額").ConfigureAwait(True)
        Await PressTabAsync().ConfigureAwait(True)

        ' セット → 入力終了
        Await ClickButtonAsync(SEL_ALL_SET, "セット", 12000).ConfigureAwait(True)
        Await _page.WaitForTimeoutAsync(500).ConfigureAwait(True)
        Await ClickButtonAsync(SEL_ALL_DONE, "入力終了", 12000).ConfigureAwait(True)
        Await _page.WaitForTimeoutAsync(700).ConfigureAwait(True)
    End Function

#End Region

End Class
