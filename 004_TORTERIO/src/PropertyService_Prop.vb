Partial Public Class PropertyService
    ''' <summary>
    ''' The string value, not the constant name, is the key that Get and Set receive, so editing a
    ''' value points every caller at a different setting. Renaming a constant leaves the key
    ''' unchanged. Unlike the RKVView.FMSTree keys further down, this value has no RKVView prefix,
    ''' so it names a separate setting from all of them.
    ''' </summary>
    Public Const FMSTree_StdViewAfterOpen As String = "FMSTree.StdViewAfterOpen"
    ''' <summary>
    ''' Each value is a dotted key, and the constant name is the value with each dot turned into an
    ''' underscore. For example, "RKVView.Abfallmanagement.LiegOrObjekt" becomes
    ''' RKVView_Abfallmanagement_LiegOrObjekt. The exceptions are marked on the constants concerned.
    ''' PropertyService is partial, so a new constant must not reuse a name declared in any other
    ''' part of the class. Visual Basic identifiers ignore letter case, so a name that differs from
    ''' an existing one only in case also collides.
    ''' </summary>
    Public Const RKVView_Abfallmanagement_LiegOrObjekt As String = "RKVView.Abfallmanagement.LiegOrObjekt"
    Public Const RKVView_Abfallmanagement_SpaltenAusblenden As String = "RKVView.Abfallmanagement.SpaltenAusblenden"
    ''' <summary>
    ''' These are Const fields, so a caller compiled in another assembly embeds the string itself.
    ''' If a value changes here, such a caller keeps using the old key until it is rebuilt.
    ''' </summary>
    Public Const RKVView_Abfallmanagement_UseLandNeu As String = "RKVView.Abfallmanagement.UseLandNeu"
    Public Const RKVView_Abfallmanagement_UseYearForDocUpload As String = "RKVView.Abfallmanagement.UseYearForDocUpload"
    Public Const RKVView_AFB_SignatureFolder As String = "RKVView.AFB.SignatureFolder"
    Public Const RKVView_AKH_RoomExportPath As String = "RKVView.AKH.RoomExportPath"
    Public Const RKVView_AKH_RoomRkvIdExportEnabled As String = "RKVView.AKH.RoomRkvIdExportEnabled"
    Public Const RKVView_ApplixAssets_Mode As String = "RKVView.ApplixAssets.Mode"
    Public Const RKVView_ATV_DocPath As String = "RKVView.ATV.DocPath"
    Public Const RKVView_ATV_EnableAuftraegeInPlan As String = "RKVView.ATV.EnableAuftraegeInPlan"
    ''' <summary>
    ''' A Visual Basic identifier cannot begin with a digit. The last segment "360DokuChangeUrl" can
    ''' only be reflected in the name because the RKVView_Baudokumentation_ prefix comes before it.
    ''' A key whose whole value began with a digit could not keep the usual naming pattern.
    ''' </summary>
    Public Const RKVView_Baudokumentation_360DokuChangeUrl As String = "RKVView.Baudokumentation.360DokuChangeUrl"
    Public Const RKVView_Baudokumentation_360Rotation As String = "RKVView.Baudokumentation.360Rotation"
    Public Const RKVView_Baudokumentation_RootPath As String = "RKVView.Baudokumentation.RootPath"
    Public Const RKVView_Baudokumentation_Update360Template As String = "RKVView.Baudokumentation.Update360Template"
    Public Const RKVView_Baudokumentation_WebPlanPath As String = "RKVView.Baudokumentation.WebPlanPath"
    ''' <summary>
    ''' Declaration order has no effect because each Const stands alone. This key follows
    ''' WebPlanPath rather than sitting in alphabetical order, and several groups continue further
    ''' down the class.
    ''' </summary>
    Public Const RKVView_Baudokumentation_Import360FotoWithUnderline As String = "RKVView.Baudokumentation.Import360FotoWithUnderline"
    Public Const RKVView_Begehung_ShowRGOnly As String = "RKVView.Begehung.ShowRGOnly"
    Public Const RKVView_Begehung_StartupList As String = "RKVView.Begehung.StartupList"
    ''' <summary>
    ''' BelegMan keys are also declared further down: NameStyleShortVNam, MultiLineRaumZuw,
    ''' RaumListSort, FreierAPText and AbteilungenNameLangTemplate. Search the whole class before
    ''' adding a BelegMan key, so that an existing key is not declared twice.
    ''' </summary>
    Public Const RKVView_BelegMan_RaumBelegtFLNutzBuero As String = "RKVView.BelegMan.RaumBelegtFLNutzBuero"
    ''' <summary>
    ''' RootPath also appears as the last segment under Baudokumentation and SeriesPrint. The module
    ''' segment keeps each one a separate key with its own stored value.
    ''' </summary>
    Public Const RKVView_BIM_RootPath As String = "RKVView.BIM.RootPath"
    ''' <summary>
    ''' Brandschutz, Brandschutzbuch and Brandschutzmanagement are three different second segments.
    ''' A key under one of them is a different string from any key under another, even when the last
    ''' segments look related. Another Brandschutz key, ShowRundgaenge, is declared further down.
    ''' </summary>
    Public Const RKVView_Brandschutz_AllgemeineDokumente As String = "RKVView.Brandschutz.AllgemeineDokumente"
    Public Const RKVView_Brandschutz_AutomatischeDatumsberechnung As String = "RKVView.Brandschutz.AutomatischeDatumsberechnung"
    Public Const RKVView_Brandschutzbuch_ShowMangelFormWennKlick As String = "RKVView.Brandschutzbuch.ShowMangelFormWennKlick"
    ''' <summary>
    ''' This key and the next differ only in "ae" versus "ä" in the last segment. They are two
    ''' distinct strings. A value set under one is not returned when the other is read, so each
    ''' caller must use the same constant as the one that wrote the value.
    ''' </summary>
    Public Const RKVView_Brandschutzmanagement_BrandschutzbuchObjektabhaengig As String = "RKVView.Brandschutzmanagement.BrandschutzbuchObjektabhaengig"
    ''' <summary>
    ''' Counterpart of the key above, spelled with "ä". Keep both while either string may still be
    ''' in use by callers or saved settings.
    ''' </summary>
    Public Const RKVView_Brandschutzmanagement_BrandschutzbuchObjektabhängig As String = "RKVView.Brandschutzmanagement.BrandschutzbuchObjektabhängig"
    ''' <summary>
    ''' BSB adds an extra level below Brandschutzmanagement, so this key and the next have four
    ''' dot-separated segments instead of three. Code that expects exactly three segments would not
    ''' split them as it does the others.
    ''' </summary>
    Public Const RKVView_Brandschutzmanagement_BSB_NeuerRundgangMangelUebernehmenVonLetzten As String = "RKVView.Brandschutzmanagement.BSB.NeuerRundgangMangelUebernehmenVonLetzten"
    Public Const RKVView_Brandschutzmanagement_BSB_ShowDocumentsBrowser As String = "RKVView.Brandschutzmanagement.BSB.ShowDocumentsBrowser"
    Public Const RKVView_Brandschutzmanagement_UseGanzesJahrBeiDokumente As String = "RKVView.Brandschutzmanagement.UseGanzesJahrBeiDokumente"
    ''' <summary>
    ''' Kunstmanagement also has an ImagePath key. The two share only their last segment and hold
    ''' separate values.
    ''' </summary>
    Public Const RKVView_Buechermanagement_ImagePath As String = "RKVView.Buechermanagement.ImagePath"
    ''' <summary>
    ''' "RKVView.Core.AppData" is the leading part of "RKVView.Core.AppDataTemplate" on the next
    ''' line. An exact-string lookup keeps them apart, but a search by the shorter string as a
    ''' prefix would match both.
    ''' </summary>
    Public Const RKVView_Core_AppData As String = "RKVView.Core.AppData"
    Public Const RKVView_Core_AppDataTemplate As String = "RKVView.Core.AppDataTemplate"
    Public Const RKVView_Core_CloseModuleNachfrage As String = "RKVView.Core.CloseModuleNachfrage"
    Public Const RKVView_Core_CreateThumbnail As String = "RKVView.Core.CreateThumbnail"
    ''' <summary>
    ''' As with AppData, this value is the leading part of the DBLogThresold key below. The two are
    ''' distinct keys, and only an exact match separates them.
    ''' </summary>
    Public Const RKVView_Core_DBLog As String = "RKVView.Core.DBLog"
    ''' <summary>
    ''' Thresold is the spelling the key is stored and looked up under. A corrected spelling would
    ''' be a different key string and would not reach an existing value.
    ''' </summary>
    Public Const RKVView_Core_DBLogThresold As String = "RKVView.Core.DBLogThresold"
    ''' <summary>
    ''' The Core group is split across the class. HelpUrl, ShowIFCViewer, ShowIFCExport and
    ''' ShowDWGChanges are declared further down.
    ''' </summary>
    Public Const RKVView_Core_DrawText As String = "RKVView.Core.DrawText"
    Public Const RKVView_Core_EnableGraphicalHierachie As String = "RKVView.Core.EnableGraphicalHierachie"
    ''' <summary>
    ''' HelpPath and the later HelpUrl are two separate keys. Setting one has no effect on what is
    ''' read under the other.
    ''' </summary>
    Public Const RKVView_Core_HelpPath As String = "RKVView.Core.HelpPath"
    Public Const RKVView_Core_IgnoreOverlappingWindows As String = "RKVView.Core.IgnoreOverlappingWindows"
    Public Const RKVView_Core_Language As String = "RKVView.Core.Language"
    Public Const RKVView_Core_LayerSettingsViewerDoc As String = "RKVView.Core.LayerSettingsViewerDoc"
    Public Const RKVView_Core_LogPath As String = "RKVView.Core.LogPath"
    Public Const RKVView_Core_DisablePlugins As String = "RKVView.Core.DisablePlugins"
    Public Const RKVView_Core_LookupPersonenAnzeige As String = "RKVView.Core.LookupPersonenAnzeige"
    Public Const RKVView_Core_PlanDarstellungViewerDoc As String = "RKVView.Core.PlanDarstellungViewerDoc"
    Public Const RKVView_Core_RegisterUriSchemeHandler As String = "RKVView.Core.RegisterUriSchemeHandler"
    Public Const RKVView_Core_ReportsPath As String = "RKVView.Core.ReportsPath"
    Public Const RKVView_Core_SaveButtonEnabled As String = "RKVView.Core.SaveButtonEnabled"
    Public Const RKVView_Core_SerializeAsZipPackage As String = "RKVView.Core.SerializeAsZipPackage"
    Public Const RKVView_Core_ShadowCopy As String = "RKVView.Core.ShadowCopy"
    Public Const RKVView_Core_ShowLeereEigenschaften As String = "RKVView.Core.ShowLeereEigenschaften"
    Public Const RKVView_Core_ShowMenubar As String = "RKVView.Core.ShowMenubar"
    Public Const RKVView_Core_ShowToolbar As String = "RKVView.Core.ShowToolbar"
    Public Const RKVView_Core_StartupWindowStateNormal As String = "RKVView.Core.StartupWindowStateNormal"
    ''' <summary>
    ''' Supress is the stored spelling of this key. As with DBLogThresold above, changing it creates
    ''' a new key.
    ''' </summary>
    Public Const RKVView_Core_SupressSaveQuery As String = "RKVView.Core.SupressSaveQuery"
    Public Const RKVView_Core_TempPath As String = "RKVView.Core.TempPath"
    Public Const RKVView_Core_UseCustomBinaryFormatter As String = "RKVView.Core.UseCustomBinaryFormatter"
    Public Const RKVView_Core_UseNewPersonSelector As String = "RKVView.Core.UseNewPersonSelector"
    Public Const RKVView_Core_UseNewPropertyGrid As String = "RKVView.Core.UseNewPropertyGrid"
    Public Const RKVView_Core_UseOnlyExistingFields As String = "RKVView.Core.UseOnlyExistingFields"
    ''' <summary>
    ''' This key has only two segments. It is also the leading part of
    ''' "RKVView.Costumer.Description", declared further down, which adds a dot and a third segment.
    ''' Both exist as independent keys.
    ''' </summary>
    Public Const RKVView_Costumer As String = "RKVView.Costumer"
    Public Const RKVView_DataCollector_PublishDefaultObjectProperties As String = "RKVView.DataCollector.PublishDefaultObjectProperties"
    Public Const RKVView_DataCollector_WritePropertyToDB As String = "RKVView.DataCollector.WritePropertyToDB"
    Public Const RKVView_DockPanel_ShowOnlyActiveDocumentCaption As String = "RKVView.DockPanel.ShowOnlyActiveDocumentCaption"
    ''' <summary>
    ''' Documents, Dokumente, Dokumentenmanagement, DocumentViewer and ProzessDokumente are five
    ''' different module segments, so none of their keys overlap. DocServerPath and
    ''' DocServerVerifyPath on the next line are likewise separate keys.
    ''' </summary>
    Public Const RKVView_Documents_DocServerPath As String = "RKVView.Documents.DocServerPath"
    Public Const RKVView_Documents_DocServerVerifyPath As String = "RKVView.Documents.DocServerVerifyPath"
    Public Const RKVView_Documents_Timeout As String = "RKVView.Documents.Timeout"
    Public Const RKVView_Documents_UseDatabase As String = "RKVView.Documents.UseDatabase"
    Public Const RKVView_Documents_UseDocServer As String = "RKVView.Documents.UseDocServer"
    ''' <summary>
    ''' The Signing keys have four segments, with Signing nested under Documents, like the BSB keys
    ''' under Brandschutzmanagement.
    ''' </summary>
    Public Const RKVView_Documents_Signing_FixedSigningRecipient As String = "RKVView.Documents.Signing.FixedSigningRecipient"
    Public Const RKVView_Documents_Signing_EnableSigning As String = "RKVView.Documents.Signing.EnableSigning"
    ''' <summary>
    ''' The stored key ends in Signing.Signing_URL, not Signing.URL as the constant name would
    ''' suggest. Anything reading or writing this setting by literal string must use the value as
    ''' written.
    ''' </summary>
    Public Const RKVView_Documents_Signing_URL As String = "RKVView.Documents.Signing.Signing_URL"
    Public Const RKVView_DocumentViewer_StartWithBlockView As String = "RKVView.DocumentViewer.StartWithBlockView"
    Public Const RKVView_Dokumente_SchlagwortAutomHinzufuegen As String = "RKVView.Dokumente.SchlagwortAutomHinzufuegen"
    Public Const RKVView_Dokumentenmanagement_PfadNormen As String = "RKVView.Dokumentenmanagement.PfadNormen"
    Public Const RKVView_Dokumentenmanagement_Spalten As String = "RKVView.Dokumentenmanagement.Spalten"
    ''' <summary>
    ''' This module has one more key further down,
    ''' "RKVView.DOX.DataProvider.AggregateValueSeperator", which sits one level deeper under
    ''' DataProvider.
    ''' </summary>
    Public Const RKVView_DOX_UseTypeTableFields As String = "RKVView.DOX.UseTypeTableFields"
    Public Const RKVView_Drawing_DisableCorrection As String = "RKVView.Drawing.DisableCorrection"
    ''' <summary>
    ''' Energiemanagement continues further down with SummenzaehlerEdit.
    ''' </summary>
    Public Const RKVView_Energiemanagement_DokPfad As String = "RKVView.Energiemanagement.DokPfad"
    Public Const RKVView_Energiemanagement_ShowAnschlussleistungVerbrauchseingabe As String = "RKVView.Energiemanagement.ShowAnschlussleistungVerbrauchseingabe"
    ''' <summary>
    ''' These Eventmanagement keys share the "RKVView.Eventmanagement." prefix. The CDayMode key
    ''' below does not, so any handling by prefix must list it separately.
    ''' </summary>
    Public Const RKVView_Eventmanagement_KursDokPfad As String = "RKVView.Eventmanagement.KursDokPfad"
    Public Const RKVView_Eventmanagement_RootPathDokumente As String = "RKVView.Eventmanagement.RootPathDokumente"
    Public Const RKVView_Eventmanagement_SavePathBestaetigung As String = "RKVView.Eventmanagement.SavePathBestaetigung"
    Public Const RKVView_Eventmanagement_SavePathRechnung As String = "RKVView.Eventmanagement.SavePathRechnung"
    ''' <summary>
    ''' Both the constant name and the value start with RKKView, not RKVView. The setting therefore
    ''' sits outside the prefix shared by every other Eventmanagement key. Aligning the prefix would
    ''' turn it into a new, empty key.
    ''' </summary>
    Public Const RKKView_Eventmanagement_CDayMode As String = "RKKView.Eventmanagement.CDayMode"

    ''' <summary>
    ''' The FMSTree keys here and ShowLinkPlanarchiv further down share the "RKVView.FMSTree."
    ''' prefix. The FMSTree_StdViewAfterOpen key at the top of the class does not, and neither does
    ''' "RKVView.Themereport.UseFMSTree".
    ''' </summary>
    Public Const RKVView_FMSTree_BigImages As String = "RKVView.FMSTree.BigImages"
    ''' <summary>
    ''' ExcludeExtensions and the later HiddenExtensions are two separate keys, each with its own
    ''' value.
    ''' </summary>
    Public Const RKVView_FMSTree_ExcludeExtensions As String = "RKVView.FMSTree.ExcludeExtensions"
    ''' <summary>
    ''' ExcludeFolder and ExcludeFolders differ by one letter but are distinct key strings. Each
    ''' must be read and written under its own name.
    ''' </summary>
    Public Const RKVView_FMSTree_ExcludeFolder As String = "RKVView.FMSTree.ExcludeFolder"
    Public Const RKVView_FMSTree_ExcludeFolders As String = "RKVView.FMSTree.ExcludeFolders"
    Public Const RKVView_FMSTree_ExecuteSPBeforeRKVCopy As String = "RKVView.FMSTree.ExecuteSPBeforeRKVCopy"
    Public Const RKVView_FMSTree_ExpandTreeTillFull As String = "RKVView.FMSTree.ExpandTreeTillFull"
    ''' <summary>
    ''' In the FOLDER_ and PATTERN_ keys, the underscore is part of the last segment. The constant
    ''' name alone therefore does not show which underscores were dots: the value must be read as
    ''' written.
    ''' </summary>
    Public Const RKVView_FMSTree_FOLDER_BESTANDSPLAENE As String = "RKVView.FMSTree.FOLDER_BESTANDSPLAENE"
    Public Const RKVView_FMSTree_FOLDER_BRANDSCHUTZPLAENE As String = "RKVView.FMSTree.FOLDER_BRANDSCHUTZPLAENE"
    ''' <summary>
    ''' FOLDER_PLANARCHIV and the later ShowLinkPlanarchiv differ in both spelling and case of their
    ''' last segment. They are unrelated key strings.
    ''' </summary>
    Public Const RKVView_FMSTree_FOLDER_PLANARCHIV As String = "RKVView.FMSTree.FOLDER_PLANARCHIV"
    Public Const RKVView_FMSTree_FOLDER_PROJEKTSPLAENE As String = "RKVView.FMSTree.FOLDER_PROJEKTSPLAENE"
    Public Const RKVView_FMSTree_FOLDER_SCANPLAENE As String = "RKVView.FMSTree.FOLDER_SCANPLAENE"
    Public Const RKVView_FMSTree_HiddenExtensions As String = "RKVView.FMSTree.HiddenExtensions"
    Public Const RKVView_FMSTree_LiegRootPath As String = "RKVView.FMSTree.LiegRootPath"
    Public Const RKVView_FMSTree_MarkierungRemoveTimer As String = "RKVView.FMSTree.MarkierungRemoveTimer"
    Public Const RKVView_FMSTree_OpenPDFImGrafikfenster As String = "RKVView.FMSTree.OpenPDFImGrafikfenster"
    Public Const RKVView_FMSTree_PATTERN_LIEGID_FOLDER As String = "RKVView.FMSTree.PATTERN_LIEGID_FOLDER"
    Public Const RKVView_FMSTree_PATTERN_OBJID_FOLDER As String = "RKVView.FMSTree.PATTERN_OBJID_FOLDER"
    Public Const RKVView_FMSTree_RKVFolder As String = "RKVView.FMSTree.RKVFolder"
    Public Const RKVView_FMSTree_ShowAufgelassene As String = "RKVView.FMSTree.ShowAufgelassene"
    ''' <summary>
    ''' The GenericExtensions group has three Publish keys: PitFM, REMEDY, and WaveOE further down.
    ''' Each is a separate key.
    ''' </summary>
    Public Const RKVView_GenericExtensions_PublishPitFM As String = "RKVView.GenericExtensions.PublishPitFM"
    Public Const RKVView_GenericExtensions_PublishREMEDY As String = "RKVView.GenericExtensions.PublishREMEDY"
    Public Const RKVView_Hinweispfeiler_XMLPath As String = "RKVView.Hinweispfeiler.XMLPath"
    Public Const RKVView_InternalUpdateCheck_InternalUpdate As String = "RKVView.InternalUpdateCheck.InternalUpdate"
    Public Const RKVView_InternalUpdateCheck_RunUpdate As String = "RKVView.InternalUpdateCheck.RunUpdate"
    Public Const RKVView_InternalUpdateCheck_ServerPath As String = "RKVView.InternalUpdateCheck.ServerPath"
    Public Const RKVView_Kostmanagement_KostSelectOrder As String = "RKVView.Kostmanagement.KostSelectOrder"
    Public Const RKVView_Kostmanagement_NameExpression As String = "RKVView.Kostmanagement.NameExpression"
    Public Const RKVView_Kostmanagement_ShowReportWarnings As String = "RKVView.Kostmanagement.ShowReportWarnings"
    ''' <summary>
    ''' Shares the last segment ImagePath with the Buechermanagement key. The module segment keeps
    ''' the two apart.
    ''' </summary>
    Public Const RKVView_Kunstmanagement_ImagePath As String = "RKVView.Kunstmanagement.ImagePath"
    Public Const RKVView_LAG_Raumsuche As String = "RKVView.LAG.Raumsuche"
    ''' <summary>
    ''' FMSTree also has a LiegRootPath key, which is a separate setting from DrawingRootFolder
    ''' here.
    ''' </summary>
    Public Const RKVView_Liegenschaftsmanagement_DrawingGroups As String = "RKVView.Liegenschaftsmanagement.DrawingGroups"
    Public Const RKVView_Liegenschaftsmanagement_DrawingRootFolder As String = "RKVView.Liegenschaftsmanagement.DrawingRootFolder"
    Public Const RKVView_Liegenschaftsmanagement_WebLinkLogo As String = "RKVView.Liegenschaftsmanagement.WebLinkLogo"
    Public Const RKVView_Liegenschaftsmanagement_AddressListTableName As String = "RKVView.Liegenschaftsmanagement.AddressListTableName"
    Public Const RKVView_Markup_PaletsTemplatePath As String = "RKVView.Markup.PaletsTemplatePath"
    Public Const RKVView_Mietflmgmt_ExportEmptyAreal As String = "RKVView.Mietflmgmt.ExportEmptyAreal"
    Public Const RKVView_MT_RemindOffset As String = "RKVView.MT.RemindOffset"
    ''' <summary>
    ''' Personaldatenverwaltung continues further down with ShotExternPNR and
    ''' ShowExternPNRAsCurrentPNR.
    ''' </summary>
    Public Const RKVView_Personaldatenverwaltung_DragFormat As String = "RKVView.Personaldatenverwaltung.DragFormat"
    Public Const RKVView_Personaldatenverwaltung_MitarbeiterDokPfad As String = "RKVView.Personaldatenverwaltung.MitarbeiterDokPfad"
    Public Const RKVView_Printing_DefaultPDFPrinter As String = "RKVView.Printing.DefaultPDFPrinter"
    Public Const RKVView_Printing_DefaultScale As String = "RKVView.Printing.DefaultScale"
    Public Const RKVView_Printing_DescriptionText As String = "RKVView.Printing.DescriptionText"
    ''' <summary>
    ''' Printing.Height and Printing.Width are separate keys from Printing.Printer.PageSize and from
    ''' the Tuerschilder.Printer PaperWidth and PaperHeight keys. No value is shared between them.
    ''' </summary>
    Public Const RKVView_Printing_Height As String = "RKVView.Printing.Height"
    Public Const RKVView_Printing_InhaltText As String = "RKVView.Printing.InhaltText"
    ''' <summary>
    ''' LogoLO, LogoLU, LogoRO and LogoRU differ only in their final two letters. Each is its own
    ''' key, and LogoSize is a fifth key alongside them.
    ''' </summary>
    Public Const RKVView_Printing_LogoLO As String = "RKVView.Printing.LogoLO"
    Public Const RKVView_Printing_LogoLU As String = "RKVView.Printing.LogoLU"
    Public Const RKVView_Printing_LogoRO As String = "RKVView.Printing.LogoRO"
    Public Const RKVView_Printing_LogoRU As String = "RKVView.Printing.LogoRU"
    Public Const RKVView_Printing_LogoSize As String = "RKVView.Printing.LogoSize"
    ''' <summary>
    ''' "RKVView.Printing.Nordpfeil" is itself a key. It is also the leading part of the Align,
    ''' OffHor, OffVer, Rot and Size keys, which follow it with no dot. A prefix search on this
    ''' value would match all six.
    ''' </summary>
    Public Const RKVView_Printing_Nordpfeil As String = "RKVView.Printing.Nordpfeil"
    Public Const RKVView_Printing_NordpfeilAlign As String = "RKVView.Printing.NordpfeilAlign"
    Public Const RKVView_Printing_NordpfeilOffHor As String = "RKVView.Printing.NordpfeilOffHor"
    Public Const RKVView_Printing_NordpfeilOffVer As String = "RKVView.Printing.NordpfeilOffVer"
    Public Const RKVView_Printing_NordpfeilRot As String = "RKVView.Printing.NordpfeilRot"
    Public Const RKVView_Printing_NordpfeilSize As String = "RKVView.Printing.NordpfeilSize"
    ''' <summary>
    ''' The Printer keys form an extra segment below Printing. The Tuerschilder.Printer keys further
    ''' down reuse several of the same last segments under their own module. The two groups are
    ''' therefore separate keys.
    ''' </summary>
    Public Const RKVView_Printing_Printer_Landscape As String = "RKVView.Printing.Printer.Landscape"
    Public Const RKVView_Printing_Printer_Margins As String = "RKVView.Printing.Printer.Margins"
    ''' <summary>
    ''' The printer name here sits under Printing.Printer.Name. The Tuerschilder group stores its
    ''' printer under a different last segment, PrinterName.
    ''' </summary>
    Public Const RKVView_Printing_Printer_Name As String = "RKVView.Printing.Printer.Name"
    Public Const RKVView_Printing_Printer_OnTop As String = "RKVView.Printing.Printer.OnTop"
    Public Const RKVView_Printing_Printer_PageKind As String = "RKVView.Printing.Printer.PageKind"
    Public Const RKVView_Printing_Printer_PageSize As String = "RKVView.Printing.Printer.PageSize"
    Public Const RKVView_Printing_Printer_PaperSourceKind As String = "RKVView.Printing.Printer.PaperSourceKind"
    Public Const RKVView_Printing_Printer_PaperSourceName As String = "RKVView.Printing.Printer.PaperSourceName"
    Public Const RKVView_Printing_Printer_PLK As String = "RKVView.Printing.Printer.PLK"
    Public Const RKVView_Printing_VerfasserText As String = "RKVView.Printing.VerfasserText"
    Public Const RKVView_Printing_Width As String = "RKVView.Printing.Width"
    ''' <summary>
    ''' Declared after Width rather than in alphabetical order. This has no effect, but keep it in
    ''' mind when checking for a duplicate Printing key.
    ''' </summary>
    Public Const RKVView_Printing_Format As String = "RKVView.Printing.Format"

    ''' <summary>
    ''' Rechnungsverwaltung has its own CreatePath key. The two are separate despite the identical
    ''' last segment.
    ''' </summary>
    Public Const RKVView_Projektmanagement_CreatePath As String = "RKVView.Projektmanagement.CreatePath"
    Public Const RKVView_Projektmanagement_CreatePathAuftrag As String = "RKVView.Projektmanagement.CreatePathAuftrag"
    Public Const RKVView_Projektmanagement_ProjektAuftragFilename As String = "RKVView.Projektmanagement.ProjektAuftragFilename"
    Public Const RKVView_Projektmanagement_ProjektAuswertungFilename As String = "RKVView.Projektmanagement.ProjektAuswertungFilename"
    Public Const RKVView_ProzessDokumente_BearbeiterUeberPNR As String = "RKVView.ProzessDokumente.BearbeiterUeberPNR"
    ''' <summary>
    ''' DokumenteUseDB is a different key from "RKVView.Documents.UseDatabase". Both may hold values
    ''' independently.
    ''' </summary>
    Public Const RKVView_ProzessDokumente_DokumenteUseDB As String = "RKVView.ProzessDokumente.DokumenteUseDB"
    Public Const RKVView_ProzessDokumente_EmailAbteilungsleitung As String = "RKVView.ProzessDokumente.EmailAbteilungsleitung"
    Public Const RKVView_ProzessDokumente_PfadAllgemeineVertraege As String = "RKVView.ProzessDokumente.PfadAllgemeineVertraege"
    Public Const RKVView_ProzessDokumente_Verfahrensart As String = "RKVView.ProzessDokumente.Verfahrensart"
    Public Const RKVView_Quickinfo_Delay As String = "RKVView.Quickinfo.Delay"
    Public Const RKVView_Quickinfo_Show As String = "RKVView.Quickinfo.Show"
    ''' <summary>
    ''' The constant holds only the key name; it is not itself SQL text.
    ''' </summary>
    Public Const RKVView_RaumConverter_SQLStatement As String = "RKVView.RaumConverter.SQLStatement"
    Public Const RKVView_Raumreservierung_MitTicket As String = "RKVView.Raumreservierung.MitTicket"

    ''' <summary>
    ''' Rechnungnen is spelled the same way in the constant name and the value. The value is the
    ''' key, so a spelling change creates a new setting.
    ''' </summary>
    Public Const RKVView_Rechnungsauswahl_ShowAlleRechnungnen As String = "RKVView.Rechnungsauswahl.ShowAlleRechnungnen"
    ''' <summary>
    ''' Rechnungsauswahl, declared just above, and Rechnungsverwaltung are different module
    ''' segments. The ShowAlleRechnungnen key is not part of this group.
    ''' </summary>
    Public Const RKVView_Rechnungsverwaltung_Bauschadenliste As String = "RKVView.Rechnungsverwaltung.Bauschadenliste"
    Public Const RKVView_Rechnungsverwaltung_CreatePath As String = "RKVView.Rechnungsverwaltung.CreatePath"
    Public Const RKVView_Rechnungsverwaltung_DefaultRechnungsTyp As String = "RKVView.Rechnungsverwaltung.DefaultRechnungsTyp"
    Public Const RKVView_Rechnungsverwaltung_DokumentenUpload As String = "RKVView.Rechnungsverwaltung.DokumentenUpload"
    Public Const RKVView_Rechnungsverwaltung_Einnahmenliste As String = "RKVView.Rechnungsverwaltung.Einnahmenliste"
    Public Const RKVView_Rechnungsverwaltung_FINAuswertungFilename As String = "RKVView.Rechnungsverwaltung.FINAuswertungFilename"
    Public Const RKVView_Rechnungsverwaltung_HaftruecklassFilename As String = "RKVView.Rechnungsverwaltung.HaftruecklassFilename"
    ''' <summary>
    ''' "SchlussberichtVI" is the leading part of "SchlussberichtVII" on the next line. Only an
    ''' exact-string match tells them apart.
    ''' </summary>
    Public Const RKVView_Rechnungsverwaltung_SchlussberichtVI As String = "RKVView.Rechnungsverwaltung.SchlussberichtVI"
    Public Const RKVView_Rechnungsverwaltung_SchlussberichtVII As String = "RKVView.Rechnungsverwaltung.SchlussberichtVII"
    Public Const RKVView_Rechnungsverwaltung_ShowAlteMaske As String = "RKVView.Rechnungsverwaltung.ShowAlteMaske"
    Public Const RKVView_Rechnungsverwaltung_ShowExtraInfo As String = "RKVView.Rechnungsverwaltung.ShowExtraInfo"
    Public Const RKVView_Rechnungsverwaltung_VorlKosten As String = "RKVView.Rechnungsverwaltung.VorlKosten"
    ''' <summary>
    ''' Remedy, REMEDYInventar and the PublishREMEDY key under GenericExtensions are three different
    ''' key strings. They do not share a prefix.
    ''' </summary>
    Public Const RKVView_Remedy_Datensuche As String = "RKVView.Remedy.Datensuche"
    Public Const RKVView_REMEDYInventar_Category As String = "RKVView.REMEDYInventar.Category"
    Public Const RKVView_RemoteOpenPlan_AnnoSchemaName As String = "RKVView.RemoteOpenPlan.AnnoSchemaName"
    Public Const RKVView_RemoteOpenPlan_AppSpace As String = "RKVView.RemoteOpenPlan.AppSpace"
    ''' <summary>
    ''' The last segment contains an underscore, AutoCreateElement_ParentHID. The value therefore
    ''' keeps one more underscore than dots, and the name cannot simply be turned back into the key
    ''' by swapping every underscore for a dot.
    ''' </summary>
    Public Const RKVView_RemoteOpenPlan_AutoCreateElement_ParentHID As String = "RKVView.RemoteOpenPlan.AutoCreateElement_ParentHID"
    Public Const RKVView_RemoteOpenPlan_AutoCreateElement_TemplateTypeUID As String = "RKVView.RemoteOpenPlan.AutoCreateElement_TemplateTypeUID"
    Public Const RKVView_RemoteOpenPlan_Markersize As String = "RKVView.RemoteOpenPlan.Markersize"
    Public Const RKVView_RemoteOpenPlan_PickUpPath As String = "RKVView.RemoteOpenPlan.PickUpPath"
    Public Const RKVView_Report_EmailSenden As String = "RKVView.Report.EmailSenden"
    Public Const RKVView_Ressourcenplaner_PfadFuerRaumfotos As String = "RKVView.Ressourcenplaner.PfadFuerRaumfotos"
    ''' <summary>
    ''' SAPInventar, REMEDYInventar and the later Inventar keys are three distinct module segments.
    ''' Only their Category keys share a last segment.
    ''' </summary>
    Public Const RKVView_SAPInventar_Category As String = "RKVView.SAPInventar.Category"
    ''' <summary>
    ''' Schluesselmanagement continues further down with GetZugewiesenePersonenInOverview.
    ''' </summary>
    Public Const RKVView_Schluesselmanagement_PublishMaxAnzahl As String = "RKVView.Schluesselmanagement.PublishMaxAnzahl"
    Public Const RKVView_Schluesselmanagement_KeineDoppelteAusgabeVonEinemSchluessel As String = "RKVView.Schluesselmanagement.KeineDoppelteAusgabeVonEinemSchluessel"
    Public Const RKVView_SelectionPanel_SyncFirstElement As String = "RKVView.SelectionPanel.SyncFirstElement"
    Public Const RKVView_SeriesPrint_RaumnutzungLeerBeiBuero As String = "RKVView.SeriesPrint.RaumnutzungLeerBeiBuero"
    Public Const RKVView_SeriesPrint_RootPath As String = "RKVView.SeriesPrint.RootPath"

    Public Const RKVView_ServerLinks_DestPath As String = "RKVView.ServerLinks.DestPath"
    Public Const RKVView_StartSeite_CalendarDefault As String = "RKVView.StartSeite.CalendarDefault"
    Public Const RKVView_Themereport_AskOpenExport As String = "RKVView.Themereport.AskOpenExport"
    Public Const RKVView_Themereport_AutoSaveExport As String = "RKVView.Themereport.AutoSaveExport"
    Public Const RKVView_Themereport_UseFMSTree As String = "RKVView.Themereport.UseFMSTree"
    ''' <summary>
    ''' The other Toolbars keys are the two Displ1280 constants further down, and only one of them
    ''' uses the RKVView prefix.
    ''' </summary>
    Public Const RKVView_Toolbars_Displ1024 As String = "RKVView.Toolbars.Displ1024"
    ''' <summary>
    ''' Same last segments as some Printing.Printer keys, but under Tuerschilder. A value set for
    ''' one group is never read through the other.
    ''' </summary>
    Public Const RKVView_Tuerschilder_Printer_Landscape As String = "RKVView.Tuerschilder.Printer.Landscape"
    Public Const RKVView_Tuerschilder_Printer_PaperName As String = "RKVView.Tuerschilder.Printer.PaperName"
    Public Const RKVView_Tuerschilder_Printer_PaperSourceKind As String = "RKVView.Tuerschilder.Printer.PaperSourceKind"
    Public Const RKVView_Tuerschilder_Printer_PaperSourceName As String = "RKVView.Tuerschilder.Printer.PaperSourceName"
    ''' <summary>
    ''' "RKVView.Web." is not a prefix of "RKVView.WebModule." because the dot follows "Web". The
    ''' Web and WebModule keys are separate groups.
    ''' </summary>
    Public Const RKVView_Web_TicketingUri As String = "RKVView.Web.TicketingUri"
    ''' <summary>
    ''' This value starts with RRKVView, a different prefix from the RKVView.Toolbars.Displ1280
    ''' constant declared below. The two constants name two separate settings even though their
    ''' remaining segments match.
    ''' </summary>
    Public Const RRKVView_Toolbars_Displ1280 As String = "RRKVView.Toolbars.Displ1280"
    Public Const RKVView_WebModule_Folder As String = "RKVView.WebModule.Folder"
    Public Const RKVView_WebModule_ZipFile As String = "RKVView.WebModule.ZipFile"

    ''' <summary>
    ''' Continuation of the BelegMan group declared earlier.
    ''' </summary>
    Public Const RKVView_BelegMan_NameStyleShortVNam As String = "RKVView.BelegMan.NameStyleShortVNam"
    Public Const RKVView_BelegMan_MultiLineRaumZuw As String = "RKVView.BelegMan.MultiLineRaumZuw"
    Public Const RKVView_BelegMan_RaumListSort As String = "RKVView.BelegMan.RaumListSort"
    Public Const RKVView_BelegMan_FreierAPText As String = "RKVView.BelegMan.FreierAPText"

    ''' <summary>
    ''' Belongs to Brandschutzmanagement, the same module as the BSB keys, not to Brandschutz.
    ''' </summary>
    Public Const RKVView_Brandschutzmanagement_EigenkontrolleSort As String = "RKVView.Brandschutzmanagement.EigenkontrolleSort"

    ''' <summary>
    ''' A separate key from HelpPath, declared earlier. Both can hold values at the same time.
    ''' </summary>
    Public Const RKVView_Core_HelpUrl As String = "RKVView.Core.HelpUrl"
    ''' <summary>
    ''' Counterpart of RRKVView_Toolbars_Displ1280 under the usual RKVView prefix. Use the constant
    ''' whose value matches the key the caller already reads and writes.
    ''' </summary>
    Public Const RKVView_Toolbars_Displ1280 As String = "RKVView.Toolbars.Displ1280"
    Public Const RKVView_XMLDoc_WaitOnSave As String = "RKVView.XMLDoc.WaitOnSave"

    Public Const RKVView_Brandschutzmanagement_DefIDGesendete As String = "RKVView.Brandschutzmanagement.DefIDGesendete"
    ''' <summary>
    ''' Uses the Brandschutz segment, not Brandschutzmanagement as the key just above does. The two
    ''' are read under different prefixes.
    ''' </summary>
    Public Const RKVView_Brandschutz_ShowRundgaenge As String = "RKVView.Brandschutz.ShowRundgaenge"
    Public Const RKVView_Bestattung_BlacklistedReports As String = "RKVView.Bestattung.BlacklistedReports"
    ''' <summary>
    ''' Seperator is the stored spelling of this key and must stay as written for existing values to
    ''' be found.
    ''' </summary>
    Public Const RKVView_DOX_DataProvider_AggregateValueSeperator As String = "RKVView.DOX.DataProvider.AggregateValueSeperator"
    ''' <summary>
    ''' Continuation of the Energiemanagement group declared earlier.
    ''' </summary>
    Public Const RKVView_Energiemanagement_SummenzaehlerEdit As String = "RKVView.Energiemanagement.SummenzaehlerEdit"

    ''' <summary>
    ''' Continuation of the FMSTree group declared earlier.
    ''' </summary>
    Public Const RKVView_FMSTree_ShowLinkPlanarchiv As String = "RKVView.FMSTree.ShowLinkPlanarchiv"
    Public Const RKVView_BelegMan_AbteilungenNameLangTemplate As String = "RKVView.BelegMan.AbteilungenNameLangTemplate"

    ''' <summary>
    ''' ShotExternPNR and ShowExternPNRAsCurrentPNR, declared further down, are two unrelated key
    ''' strings. Each is matched exactly as written in its value.
    ''' </summary>
    Public Const RKVView_Personaldatenverwaltung_ShotExternPNR As String = "RKVView.Personaldatenverwaltung.ShotExternPNR"

    Public Const RKVView_Version_CopyAllVersions As String = "RKVView.Version.CopyAllVersions"
    Public Const RKVView_Schluesselmanagement_GetZugewiesenePersonenInOverview As String = "RKVView.Schluesselmanagement.GetZugewiesenePersonenInOverview"
    ''' <summary>
    ''' PrinterName under Tuerschilder.Printer is a different key from Name under Printing.Printer.
    ''' The two printer settings do not share a value.
    ''' </summary>
    Public Const RKVView_Tuerschilder_Printer_PrinterName As String = "RKVView.Tuerschilder.Printer.PrinterName"
    Public Const RKVView_GenericExtensions_PublishWaveOE As String = "RKVView.GenericExtensions.PublishWaveOE"

    ''' <summary>
    ''' Continuation of the Core group. ShowIFCViewer, ShowIFCExport and ShowDWGChanges are three
    ''' independent keys.
    ''' </summary>
    Public Const RKVView_Core_ShowIFCViewer As String = "RKVView.Core.ShowIFCViewer"
    Public Const RKVView_Core_ShowIFCExport As String = "RKVView.Core.ShowIFCExport"
    Public Const RKVView_Core_ShowDWGChanges As String = "RKVView.Core.ShowDWGChanges"

    ''' <summary>
    ''' This key begins with "RKVView.Costumer" plus a dot, so it extends the two-segment Costumer
    ''' key declared earlier. Both remain separate values.
    ''' </summary>
    Public Const RKVView_Costumer_Description As String = "RKVView.Costumer.Description"
    Public Const RKVView_Saettigung_Value As String = "RKVView.Saettigung.Value"
    ''' <summary>
    ''' See ShotExternPNR above. This key is independent of that one.
    ''' </summary>
    Public Const RKVView_Personaldatenverwaltung_ShowExternPNRAsCurrentPNR As String = "RKVView.Personaldatenverwaltung.ShowExternPNRAsCurrentPNR"

    ''' <summary>
    ''' The value uses the segment Baudoku, not Baudokumentation like the other keys of this module.
    ''' These two keys therefore do not share the RKVView.Baudokumentation prefix.
    ''' </summary>
    Public Const RKVView_Baudokumentation_UseDBForCams As String = "RKVView.Baudoku.UseDBForCams"
    ''' <summary>
    ''' Also under RKVView.Baudoku, matching the key above rather than the other Baudokumentation
    ''' keys.
    ''' </summary>
    Public Const RKVView_Baudokumentation_PlanImgViewDistance As String = "RKVView.Baudoku.PlanImgViewDistance"

    ''' <summary>
    ''' The Inventar keys form their own group, separate from SAPInventar and REMEDYInventar.
    ''' </summary>
    Public Const RKVView_Inventar_BABereich As String = "RKVView.Inventar.BABereich"
    Public Const RKVView_Inventar_NewDefaultEigentuemer As String = "RKVView.Inventar.NewDefaultEigentuemer"
    Public Const RKVView_Inventar_NewDefaultKostenstelle As String = "RKVView.Inventar.NewDefaultKostenstelle"
    Public Const RKVView_Inventar_NewShowCompanySelectors As String = "RKVView.Inventar.NewShowCompanySelectors"
    Public Const RKVView_Inventar_RechnungsnummerMandatory As String = "RKVView.Inventar.RechnungsnummerMandatory"
    ''' <summary>
    ''' Together with PaperHeight, these keys complete the Tuerschilder.Printer group started
    ''' earlier. They are separate from Printing.Width and Printing.Height.
    ''' </summary>
    Public Const RKVView_Tuerschilder_Printer_PaperWidth As String = "RKVView.Tuerschilder.Printer.PaperWidth"
    Public Const RKVView_Tuerschilder_Printer_PaperHeight As String = "RKVView.Tuerschilder.Printer.PaperHeight"
    ''' <summary>
    ''' Four segments, with AusgabeDlg nested under Tuerschilder, like the Printer keys of the same
    ''' module.
    ''' </summary>
    Public Const RKVView_Tuerschilder_AusgabeDlg_GrobVersionen As String = "RKVView.Tuerschilder.AusgabeDlg.GrobVersionen"

End Class
