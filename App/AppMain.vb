''' <summary>
''' The client install program: GistCore set up from the system file and GistSettings.ini, the
''' first pack of the application product list (with its product from the product list and the
''' server's ini files seeded by Set_Pre) installed by GistClient for the sigla and server of the
''' [Unattended] section, and the run ended by Terminate.AbEnd.
''' </summary>
Module AppMain

    Sub Main()
        Dim gd As New GistCore.GlobalData
        gd.AssignDefaultGlobalValues()
        Dim t_ok As Boolean = GistCore.Storage.Get_GISTALLERSYS(gd)
        GistCore.Logging.StartLog("default")
        gd.ReAssignGlobalVars()
        t_ok = t_ok AndAlso GistCore.Storage.Get_GistSettings(gd) AndAlso gd.GistSettings.Unattended.IsOn _
            AndAlso GistCore.Storage.Get_ProductPacks(True, gd.Paths.Gistaller_P.GistAppliProLstPath, gd) _
            AndAlso gd.Product.ProductPacks.Count > 0 _
            AndAlso GistCore.Storage.Get_EleProdIni(gd, False)
        If Not t_ok Then GistCore.Terminate.AbEnd(gd, 1, Nothing, Nothing, Nothing, "Nessun pacchetto da installare")

        With gd.GistSettings.Unattended
            gd.ActiveGIS.InfoSiglaToInstall.Nome = .Sigla
            gd.UIforms.NomeIpServer = If(.NomeServer = GisTypeLib.Enums.e__AutoManual.Manuale.ToString, .IPserver, .NomeServer)
        End With
        gd.Product.PackProdottoAttivo = CType(gd.Product.ProductPacks.GetByIndex(0), GisTypeLib.Structures.s__ProductPacking)
        ' The pack's product: the one whose internal name is the pack's folder name.
        For Each t_info As GisTypeLib.Structures.s__InfoProdotto In gd.Product.ElencoProdotti.Values
            If t_info.NomeInterno = gd.Product.PackProdottoAttivo.Name Then gd.Product.SelectedName = t_info.Desc
        Next
        gd.Product.InfoProdottoAttivo = CType(gd.Product.ElencoProdotti(gd.Product.SelectedName), GisTypeLib.Structures.s__InfoProdotto)
        gd.Modes.GistallerType = gd.Product.PackProdottoAttivo.Gistallertype
        Select Case gd.Modes.GistallerType
            Case GisTypeLib.Enums.e__GistallerType.BaseCompleta, GisTypeLib.Enums.e__GistallerType.BaseAggiornamento
                gd.Product.GistallerProduct = GisTypeLib.Enums.e__GistallerProduct.GiServer
            Case Else
                gd.Product.GistallerProduct = GisTypeLib.Enums.e__GistallerProduct.Applicativo
        End Select
        gd.bTMYenabled = CBool(If(System.Configuration.ConfigurationManager.AppSettings("TMYenabled"), Boolean.FalseString))
        If Not GistCore.Storage.Set_Pre(gd) Then GistCore.Terminate.AbEnd(gd, 1, Nothing, Nothing, Nothing, "File ini del server non leggibili")

        Dim t_frm As New frm_Applicativo
        t_frm.bCanClose = False
        t_frm.lbl_Infos.Text = "Installazione di " & gd.Product.PackProdottoAttivo.PackDesc & " per la sigla " & gd.ActiveGIS.InfoSiglaToInstall.Nome & " ..."
        t_frm.Show()
        t_frm.Refresh()
        t_ok = GistClient.ClientInstaller.RunInstall(gd)
        t_frm.bCanClose = True
        t_frm.Close()

        GistCore.Terminate.AbEnd(gd, If(t_ok, 0, 1))
    End Sub
End Module
