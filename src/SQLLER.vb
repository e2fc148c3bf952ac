Module SQLLER

    ''' <summary>
    ''' The foreign keys that the integrity check adds again, each in the WITH CHECK form.
    ''' </summary>
    Public SQLVER As String() = {
        "ALTER TABLE [dbo].[SERI_NO] WITH CHECK  ADD CONSTRAINT [FK_SERI_NO_FIS] FOREIGN KEY ([FIS]) REFERENCES [dbo].[FIS] ([ID])",
        "ALTER TABLE [dbo].[FIS_DETAY] WITH CHECK  ADD CONSTRAINT [FK_FIS_DETAY_FIS] FOREIGN KEY ([FIS]) REFERENCES [dbo].[FIS] ([ID])",
        "ALTER TABLE [dbo].[STOK_BARKOD] WITH CHECK  ADD CONSTRAINT [FK_STOK_BARKOD_STOK] FOREIGN KEY ([STOK]) REFERENCES [dbo].[STOK] ([ID])",
        "ALTER TABLE [dbo].[FINANS_DETAY] WITH CHECK  ADD CONSTRAINT [FK_FINANS_DETAY_FINANS] FOREIGN KEY ([FINANS]) REFERENCES [dbo].[FINANS] ([ID])"
    }

End Module
