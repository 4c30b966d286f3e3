' Stand-in for the CAD host's constants (SolidWorks.Interop.swconst). A CAD system is not rebuilt
' here: these are the enums and members that the add-in names. Where the add-in's code uses a
' literal for one of them, the member has that literal's value.

Namespace SolidWorks.Interop.swconst

    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    Public Enum swMessageBoxIcon_e
        swMbWarning = 1
        swMbInformation = 2
        swMbQuestion = 3
        swMbStop = 4
    End Enum

    Public Enum swMessageBoxBtn_e
        swMbOk = 2
        swMbOkCancel = 3
        swMbYesNo = 5
        swMbYesNoCancel = 6
    End Enum

    Public Enum swMessageBoxResult_e
        swMbHitAbort = 1
        swMbHitNo = 3
        swMbHitOk = 4
        swMbHitRetry = 5
        swMbHitYes = 6
        swMbHitCancel = 7
    End Enum

    <Flags>
    Public Enum swCommandItemType_e
        swMenuItem = 1
        swToolbarItem = 2
    End Enum

    ''' <summary>
    ''' Only the selection types that SelectTypeOf reports are listed; SolidWorks defines many more,
    ''' such as edges and vertices.
    ''' </summary>
    Public Enum swSelectType_e
        swSelNOTHING = 0
        swSelFACES = 2
        swSelDATUMPLANES = 4
        swSelSKETCHES = 9
        swSelVIEWS = 12
        swSelCOMPONENTS = 20
        swSelBODYFEATURES = 22
        swSelSOLIDBODIES = 76
    End Enum

    Public Enum swBodyType_e
        swAllBodies = -1
    End Enum

    Public Enum swCustomInfoType_e
        swCustomInfoText = 30
    End Enum

    Public Enum swCustomPropertyAddOption_e
        swCustomPropertyOnlyIfNew = 0
        swCustomPropertyDeleteAndAdd = 1
    End Enum

    Public Enum swFeatureMgrPane_e
        swFeatMgrPaneTop = 0
    End Enum

    Public Enum swFeatureTreeFolderType_e
        swFeatureTreeFolder_Containing = 2
    End Enum

    Public Enum swNameType_e
        swFeatureName = 1
    End Enum

    Public Enum swRefPlaneReferenceConstraints_e
        swRefPlaneReferenceConstraint_Distance = 8
        swRefPlaneReferenceConstraint_MidPlane = 128
        swRefPlaneReferenceConstraint_OptionFlip = 256
    End Enum

    Public Enum swRebuildOnActivation_e
        swDontRebuildActiveDoc = 1
    End Enum

    Public Enum swPropertyManagerPageOptions_e
        swPropertyManagerOptions_OkayButton = 1
        swPropertyManagerOptions_CancelButton = 2
        swPropertyManagerOptions_LockedPage = 4
        swPropertyManagerOptions_PushpinButton = 8
    End Enum

    Public Enum swPropertyManagerPageStatus_e
        swPropertyManagerPage_Okay = 0
    End Enum

    Public Enum swPropertyManagerPageCloseReasons_e
        swPropertyManagerPageClose_Okay = 1
        swPropertyManagerPageClose_Cancel = 2
        swPropertyManagerPageClose_UserEscape = 4
        swPropertyManagerPageClose_Apply = 5
    End Enum

    ''' <summary>
    ''' Types that SolidWorks defines, such as the slider and bitmap, have no member here, so
    ''' AddControl2 cannot create them as typed controls.
    ''' </summary>
    Public Enum swPropertyManagerPageControlType_e
        swControlType_Label = 1
        swControlType_Checkbox = 2
        swControlType_Button = 3
        swControlType_Option = 4
        swControlType_Listbox = 6
        swControlType_Combobox = 7
        swControlType_Numberbox = 8
        swControlType_Selectionbox = 9
    End Enum

    Public Enum swPropertyManagerPageControlLeftAlign_e
        swControlAlign_Indent = 2
    End Enum

    <Flags>
    Public Enum swAddControlOptions_e
        swControlOptions_Visible = 1
        swControlOptions_Enabled = 2
    End Enum

    <Flags>
    Public Enum swAddGroupBoxOptions_e
        swGroupBoxOptions_Checkbox = 1
        swGroupBoxOptions_Checked = 2
        swGroupBoxOptions_Expanded = 4
        swGroupBoxOptions_Visible = 8
    End Enum

    Public Enum swNumberboxUnitType_e
        swNumberBox_Length = 3
    End Enum

End Namespace
