// Stand-in for the host program's tooth-chart enums in Rallato.Common (Rallato.Common.Mouth).
// Values as the paint-type code in RallatoSharedNondb uses and documents them.
using System;

namespace Rallato.Common.Mouth
{
    [Flags]
    public enum EPaint2DSurfMaskFlags
    {
        f2DSurfMaskM = 0x1, f2DSurfMaskO = 0x2, f2DSurfMaskD = 0x4, f2DSurfMaskL = 0x8,
        f2DSurfMaskF = 0x10, f2DSurfMaskV = 0x20, f2DSurfMaskP = 0x40, f2DSurfMaskE = 0x80,
        f2DSurfMaskS = 0x100, f2DSurfMaskT = 0x200, f2DSurfMaskI = 0x400, f2DSurfMaskG = 0x800,
        f2DSurfMaskX = 0x1000, f2DSurfMaskQ = 0x2000, f2DSurfMaskH = 0x4000, f2DSurfMask5 = 0x8000,
        paint2dsrMesial = 0x1, paint2dsrOcclusal = 0x2, paint2dsrDistal = 0x4, paint2dsrLingual = 0x8,
        paint2dsrFaciallab = 0x10, paint2dsrS = 0x20, paint2dsrPit1 = 0x40, paint2dsrPit6 = 0x80,
        paint2dsrCuspMesioFcl = 0x100, paint2dsrCuspMesioLngl = 0x200, paint2dsrCuspDistoFcl = 0x400,
        paint2dsrCuspDistoLngl = 0x800, paint2dsrPit2 = 0x1000, paint2dsrPit4 = 0x2000, paint2dsrPit3 = 0x4000,
        paint2dsrPit5 = 0x8000
    }

    public enum EPaintType
    {
        ptNone = 0, ptUndefined = 1, ptSealant = 6, ptCrownSolid = 7, ptCrownHatched = 8, ptCrown34 = 11,
        ptCrown34Hatched = 12, ptCrown34Outline = 13, ptDriftingDistal = 25, ptDriftingMesial = 26,
        ptExtraction = 27, ptUnerupted = 30, ptNonFunction = 33, ptFractured = 36,
        ptSurfaceRestorationSolid = 40, ptSurfaceRestorationHatched = 41, ptSurfaceRestorationDot = 42,
        ptAbrasion = 43, ptInlayDotted = 44, ptInlayHatched = 45, ptInlaySolid = 46
    }

    public enum ERallatoToothNumber
    {
        tooth1 = 1, tooth2, tooth3, tooth4, tooth5, tooth6, tooth7, tooth8, tooth9, tooth10, tooth11, tooth12,
        tooth13, tooth14, tooth15, tooth16, tooth17, tooth18, tooth19, tooth20, tooth21, tooth22, tooth23,
        tooth24, tooth25, tooth26, tooth27, tooth28, tooth29, tooth30, tooth31, tooth32,
        toothA, toothB, toothC, toothD, toothE, toothF, toothG, toothH, toothI, toothJ, toothK, toothL,
        toothM, toothN, toothO, toothP, toothQ, toothR, toothS, toothT
    }
}
