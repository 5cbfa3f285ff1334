''' <summary>
''' Provides bit-level helpers for tag header words and word arrays. TagBitMasks names fixed masks
''' for a 32-bit layout. TagBits packs and unpacks header words: BuildPcWord combines length, fixed
''' bits, a signed flag and parity, and GetPcLength and the flag checks read fields back. The array
''' overloads join two elements into a 32-bit value and reuse the scalar extractors. Every shift,
''' mask and index in TagBits is read from EmbeddedData at call time, so the bit layout is set by
''' that data.
''' </summary>
<CLSCompliant(False)>
<HideModuleName()>
Friend Module TagBitMasks

  Public Const PrefixBitCount As Integer = 16
  Public Const HeaderByte As Byte = &HE2
  ''' <summary>
  ''' Equals HeaderByte shifted left by 20 bits: &amp;HE2 &lt;&lt; 20 = &amp;HE200000.
  ''' </summary>
  Public Const HeaderMask As UInt32 = &HE200000UI
  Public Const FilterMask As UInt32 = &HFF000000UI
  ''' <summary>
  ''' PartitionMask covers bits 12 to 23 and ItemRefMask covers bits 0 to 11; the two are disjoint
  ''' and together span the low 24 bits.
  ''' </summary>
  Public Const PartitionMask As UInt32 = &HFFF000UI
  Public Const ItemRefMask As UInt32 = &HFFFUI
  ''' <summary>
  ''' Each BitNMask is 1 &lt;&lt; N, so Bit12Mask = &amp;H1000 = 4096.
  ''' </summary>
  Public Const Bit19Mask As UInt32 = &H80000UI
  Public Const Bit18Mask As UInt32 = &H40000UI
  Public Const Bit17Mask As UInt32 = &H20000UI
  Public Const Bit16Mask As UInt32 = &H10000UI
  Public Const Bit15Mask As UInt32 = &H8000UI
  Public Const Bit14Mask As UInt32 = &H4000UI
  Public Const Bit13Mask As UInt32 = &H2000UI
  Public Const Bit12Mask As UInt32 = &H1000UI
  Public Const Bit11Mask As UInt32 = &H800UI
  Public Const Bit10Mask As UInt32 = &H400UI
  Public Const Bit9Mask As UInt32 = &H200UI
  Public Const Bit8Mask As UInt32 = &H100UI
  Public Const Bit7Mask As UInt32 = &H80UI
  Public Const Bit6Mask As UInt32 = &H40UI
  Public Const Bit5Mask As UInt32 = &H20UI
  Public Const Bit4Mask As UInt32 = &H10UI
  Public Const Bit3Mask As UInt32 = &H8UI
  Public Const Bit2Mask As UInt32 = &H4UI
  Public Const Bit1Mask As UInt32 = &H2UI
  Public Const Bit0Mask As UInt32 = &H1UI

End Module

<CLSCompliant(False)>
<HideModuleName()>
Friend Module TagBits

  Public Function CeilingDivide(ByVal value As Integer) As Integer
    ' Integer division \ truncates, so any rounding comes only from the stored offset added before
    ' dividing.
    Return (value + EmbeddedData.ReadInt32(13420)) \ EmbeddedData.ReadInt32(13424)
  End Function

  Public Function ExtractByte(ByVal value As UInt32) As Byte
    ' CByte throws OverflowException if the masked value exceeds 255.
    Return CByte((value >> EmbeddedData.ReadInt32(13428)) And EmbeddedData.ReadInt32(13432))
  End Function

  Public Function ExtractByte(ByVal value() As UInt16) As Byte
    ' The element is widened to UInt32 before shifting so its bits are not lost, then ORed with a
    ' second element; the array must be long enough for both stored indices or an
    ' IndexOutOfRangeException follows.
    Dim i As UInt32 = (CType(value(EmbeddedData.ReadInt32(13436)), UInt32) << EmbeddedData.ReadInt32(13440)) Or value(EmbeddedData.ReadInt32(13444))
    Return ExtractByte(i)
  End Function

  Public Function ExtractWordLow(ByVal value As UInt32) As UInt16
    ' CUShort throws OverflowException if the masked value exceeds 65535.
    Return CUShort((value >> EmbeddedData.ReadInt32(13448)) And EmbeddedData.ReadInt32(13452))
  End Function

  Public Function ExtractWordLow(ByVal value() As UInt16) As UInt16
    Dim i As UInt32 = (CType(value(EmbeddedData.ReadInt32(13456)), UInt32) << EmbeddedData.ReadInt32(13460)) Or value(EmbeddedData.ReadInt32(13464))
    Return ExtractWordLow(i)
  End Function

  Public Function ExtractWordHigh(ByVal value As UInt32) As UInt16
    Return CUShort((value >> EmbeddedData.ReadInt32(13468)) And EmbeddedData.ReadInt32(13472))
  End Function

  Public Function ExtractWordHigh(ByVal value() As UInt16) As UInt16
    Dim i As UInt32 = (CType(value(EmbeddedData.ReadInt32(13476)), UInt32) << EmbeddedData.ReadInt32(13480)) Or value(EmbeddedData.ReadInt32(13484))
    Return ExtractWordHigh(i)
  End Function

  Public Function BuildPcWord(ByVal length As Integer, ByVal isSigned As Boolean, ByVal parity As Byte) As UInt16
    ' CType throws OverflowException for a negative length or one above 65535, and bits shifted
    ' past 16 are dropped from the UInt16.
    Dim xLength As UInt16 = CType(length, UInt16) << EmbeddedData.ReadInt32(13488)
    Dim xParity, xSigned As UInt16
    Dim xFixed1 As UInt16 = CType(EmbeddedData.ReadInt32(13492), UInt16)
    Dim xFixed2 As UInt16 = CType(EmbeddedData.ReadInt32(13496), UInt16)

    xSigned = CType(IIf(isSigned, EmbeddedData.ReadInt32(13500), EmbeddedData.ReadInt32(13504)), UInt16) << EmbeddedData.ReadInt32(13508)
    ' IIf evaluates both branches and returns Object, hence the CType; parity is used only when
    ' isSigned is True, otherwise a stored value replaces it.
    xParity = CType(IIf(isSigned, parity, EmbeddedData.ReadInt32(13512)), UInt16) << EmbeddedData.ReadInt32(13516)
    ' Fields are merged with Or, so overlapping fields combine their bits rather than overwrite
    ' each other.
    Return xLength Or xFixed1 Or xFixed2 Or xSigned Or xParity
  End Function

  Public Function GetPcLength(ByVal pcWord As UInt16) As Integer
    ' Only a right shift is applied with no mask, so every bit above the shift amount counts
    ' toward the length.
    Return pcWord >> EmbeddedData.ReadInt32(13520)
  End Function

  Public Function IsFlagOneSet(ByVal pcWord As UInt16) As Boolean
    ' Extracts a field by shift and mask, turns the match with a stored value into 1 or 0, and
    ' compares that with another stored value.
    Return If(((pcWord >> EmbeddedData.ReadInt32(13524)) And EmbeddedData.ReadInt32(13528)) = EmbeddedData.ReadInt32(13532), 1, 0) = EmbeddedData.ReadInt32(13536)
  End Function

  Public Function IsFlagTwoSet(ByVal pcWord As UInt16) As Boolean
    Return If(((pcWord >> EmbeddedData.ReadInt32(13540)) And EmbeddedData.ReadInt32(13544)) = EmbeddedData.ReadInt32(13548), 1, 0) = EmbeddedData.ReadInt32(13552)
  End Function

  Public Function IsValidPcWord(ByVal pcWord As UInt16) As Boolean
    ' NonEpcTag.Initialize2 and TagRegistry.CreateTag both rely on this test to reject headers.
    Return If(((pcWord >> EmbeddedData.ReadInt32(13556)) And EmbeddedData.ReadInt32(13560)) = EmbeddedData.ReadInt32(13564), 1, 0) = EmbeddedData.ReadInt32(13568)
  End Function

  Public Function GetLowByte(ByVal pcWord As UInt16) As Byte
    ' CByte throws OverflowException if the stored mask lets through a value above 255.
    Return CByte(pcWord And EmbeddedData.ReadInt32(13572))
  End Function
End Module
