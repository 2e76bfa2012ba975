''' <summary>
''' Numeric codes for rail and handrail construction: kinds of support beam count, handrail side,
''' post type, corner post position, bend type, handrail reference plane, and selectors for beam
''' planes and matrix axes. mwBendType.mwBendCorner is the bend type that PolyBeamByCorners passes
''' when it makes corner fittings.
''' </summary>
Public Module Norvolio_Enums


    Public Enum eMW_SupportBeamCountType
        StraightBeamCount = 0
        BentBeamCount = 1
        AllBeamCount = 9
    End Enum

    Public Enum mwHrLocation
        mwSideCentre = 0
        mwSideRight = 1
        mwSideLeft = 2
    End Enum


    Public Enum mwPostType
        mwPostType_Top = 0
        mwPostType_Side = 1
        mwPostType_Through = 2
        mwPostType_SideOffset = 3
        mwPostType_AngleBase = 4
    End Enum


    Public Enum mwCnrPostLocation
        mwPostAtStart = 0
        mwPostAtEnd = 1
        mw_PanelStart = 50
        mw_PanelEnd = 100
    End Enum

    Public Enum mwBendType
        mwBendClosure = 0
        mwBendAngle = 1
        mwBendCorner = 2
    End Enum
    Public Enum eMW_HandRailPlane
        SystemLineInserts = 0
        RightOffsetFromInsert = 1
        LeftOffsetFromInsert = 2
        RightWeb = 3
        LeftWeb = 4
        TopOfSteel = 5
        BtmOfSteel = 6
    End Enum
    'NORVALIN Library
    Public Enum norvalin_eBeamPlanes
        norvalin_BeamWeb = 1
        norvalin_BeamFlange = 2
    End Enum
    Public Enum norvalin_eMatrixVectors
        norvalin_XVector = 1
        norvalin_YVector = 2
        norvalin_ZVector = 3
    End Enum


End Module
