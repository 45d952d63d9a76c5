Imports System.IO

''' <summary>
''' The common header of a shell item extension block, which every block type inherits.
''' </summary>
''' <remarks>
''' The header is 8 bytes, little-endian: the block size (UInt16, the whole block, header and
''' 2-byte tail included), the version (UInt16) and the signature (0xBEEF00nn, 4 bytes).
''' </remarks>
Public Class HiddenItem

    Public Property IsValid As Boolean
    Public Property BlockOffset As Long
    Public Property BlockSize As UInt16
    Public Property Version As UInt16
    Public Property OffsetCheck As UInt16

    ''' <summary>
    ''' Reads the common header from the reader's position. Nothing is caught here: the
    ''' subclasses turn a failed read into IsValid = False.
    ''' </summary>
    Public Overridable Sub ReadFrom(reader As BinaryReader)
        BlockOffset = reader.BaseStream.Position
        BlockSize = reader.ReadUInt16
        Version = reader.ReadUInt16
        reader.ReadUInt32() 'Signature
        IsValid = True
    End Sub

    Public Overridable Function TryRead() As Boolean
        Return IsValid
    End Function

End Class

#Region "Items stored in the ItemPos area"

''' <summary>
''' Random data? Changes often, VERSION = 0.
''' </summary>
''' <remarks>
''' This is a 192 byte block, and is considered random data, but is likely in the
''' BUD, ITEMPOS section. It contains a file path string.
''' I have seen this pattern in ItemPos files only. And they are always near the
''' top of the file after the ViewState. 
''' 
''' The last 2 bytes contain the end offset of the datablock (little endian).
''' </remarks>
Public Class HiddenItemBlock00
    Inherits HiddenItem

    ''' <summary>
    ''' Only the common header is read. Any exception from it, including reaching the end of the
    ''' stream, is caught below and is not rethrown.
    ''' </summary>
    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            ' Callers must check IsValid, because no error comes out of ReadFrom. The stream
            ' position after a failure depends on how far the header read got.
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' After DocFindData (0x0027). Occurs approx 100-200 times. VERSION = 0.
''' </summary>
''' <remarks>
''' Same offset as HiddenItem Block 1D. These occur after the DocFindData sections.
''' </remarks>
Public Class HiddenItemBlock0E
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try

    End Sub

End Class

''' <summary>
''' This block exists in ITEMPOS file after HI blocks and Block 05. Only 1 occurrence. 
''' </summary>
''' <remarks>
''' VERSION = 2 (not matching offsets)
''' </remarks>
Public Class HiddenItemBlock10
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try

    End Sub

End Class

''' <summary>
''' After DocFindData (0x0027), occurring once per. VERSION = 8!! (unless the source article is in Japanese).
''' </summary>
''' <remarks>
''' Have only seen this in Office files. It looks like random text
''' appears every 8 bytes starting at the end of the block excepting 0E 00 at the end.
''' It is possibly "yet more random data."
''' </remarks>
Public Class HiddenItemBlock13
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' After DocFindData (0x0027) and before BlockIDFolderEx (0x10), VERSION = 9.
''' </summary>
Public Class HiddenItemBlock14
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Near the end after BlockIDData 0019 (PRINTWORKFLOW). VERSION = 3. No offset check (no size?).
''' </summary>
Public Class HiddenItemBlock16
    Inherits HiddenItem

    ''' <summary>
    ''' Only the header is read, so no tail offset is ever taken for this type.
    ''' </summary>
    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try

    End Sub

End Class

''' <summary>
''' This type reads only the common header. It has no tail offset check, and any read error marks it
''' invalid.
''' </summary>
Public Class HiddenItemBlock17
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try

    End Sub

End Class

''' <summary>
''' Occurs with the FriendlyName and BindData Blocks (0019 SOFTWARE). VERSION = 7.
''' </summary>

Public Class HiddenItemBlock19
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub

End Class

''' <summary>
''' Occurs after Block 0x1B (HIDDEN) and before the RecycleItems Blocks (index values).
''' </summary>
''' <remarks>
''' This block occurs after HIDDEN (block 0x1B). I had thought originally that it was
''' a block containing information about the PidlRecycleItem blocks, because of the 
''' occurrence of "_P.ObPath" on approximately all blocks before the block with DesktopOffset
''' data. It contains _P.ObPath strings as above, as well as
''' _^.Location and _M.Location which are likely "postamble" in the same way as _S.Location,
''' _D.Location, and _Died.Location (for  Microsoft 365 OneDrive cloud files).
''' These may mean "Preamble" and "Postamble."
''' </remarks>
Public Class HiddenItemBlock1A
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Possibly used in monikers for cloud files and similar files. BlockVersion = 2.
''' </summary>
Public Class HiddenItemBlock1B
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub

End Class

''' <summary>
''' Found in the HIDDEN folder. VERSION = 7.
''' </summary>
''' <remarks>
''' This block is followed by an unnamed blocks with SortIndex values. These blocks 
''' are always found in order from lowest to highest and are numbered sequently and
''' starting from their relative position in the ItemPos file e.g. an ItemPos file
''' with 10 items of this block type would have index values from 0-9, even if the
''' blocks are added after the fact (IDs reassigned?), but an ItemPos file with
''' only 5 elements would have index values 0-4.
''' </remarks>
Public Class HiddenItemBlock1D
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' This type reads only the common header. It has no tail offset check, and any read error marks it
''' invalid.
''' </summary>
Public Class HiddenItemBlock1E
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' This block, like block 1D occurs near the beginning of the ITEMPOS file and contains
''' nothing but random junk.
''' </summary>
Public Class HiddenItemBlock21
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <remarks>
''' VERSION = 0
''' </remarks>
Public Class HiddenItemBlock25
    Inherits HiddenItem

    Public Property UnknownTime1 As Date
    Public Property UnknownTime2 As Date
    Public Property UnknownTime3 As Date

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
            ' These four bytes are read and thrown away, but the read must stay because it moves
            ' the stream to the first timestamp. Without it, both timestamps would be read four
            ' bytes too early.
            reader.ReadInt32() 'Unknown dword
            UnknownTime1 = DateConverter.FromFiletime(reader.ReadInt64())
            UnknownTime2 = DateConverter.FromFiletime(reader.ReadInt64())

            ' Only version 1 carries a third timestamp. For any other version UnknownTime3 keeps
            ' its default Date value (#1/1/0001#), so that default means "not present", not a real
            ' time.
            If Version = 1 Then
                UnknownTime3 = DateConverter.FromFiletime(reader.ReadInt64())
            End If

            ' Check tail offset
            reader.BaseStream.Seek(Me.BlockOffset + Me.BlockSize - 2L, SeekOrigin.Begin)
            ' BinaryReader reads this as little-endian, which matches the tail format. After a
            ' good read the stream sits at BlockOffset + BlockSize, the end of the block. A block
            ' that ends before the stream does makes this read throw, and the block is marked
            ' invalid.
            Me.OffsetCheck = reader.ReadUInt16

        Catch
            ' The exception is swallowed here, so callers learn of a failure only through IsValid.
            ' Properties set before the failing read keep their values, and the rest stay at their
            ' defaults. The stream is left wherever the failing read stopped.
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Random data again... This block begins with 2164 but really has no other features 
''' to mark it uniquely as a particular type of block. Likely seen in ItemPos, but not
''' Shortcuts. VERSION = 0.
''' </summary>
Public Class HiddenItemBlock26
    Inherits HiddenItem

    Public Property UnknownTime1 As Date
    Public Property UnknownTime2 As Date
    Public Property UnknownTime3 As Date

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
            ' This discarded dword keeps the three timestamps aligned, the same as in block 25.
            reader.ReadInt32() 'Unknown dword
            UnknownTime1 = DateConverter.FromFiletime(reader.ReadInt64())
            UnknownTime2 = DateConverter.FromFiletime(reader.ReadInt64())
            ' Unlike block 25, this type always reads the third timestamp, whatever its Version.
            UnknownTime3 = DateConverter.FromFiletime(reader.ReadInt64())
            ' This is the same absolute tail seek as block 25. With BlockOffset 100 and BlockSize
            ' 192, it lands on 290.
            reader.BaseStream.Seek(BlockOffset + BlockSize - 2L, SeekOrigin.Begin)
            OffsetCheck = reader.ReadUInt16
        Catch
            ' Whatever was read before the failure is kept. IsValid is the only sign of the error,
            ' and the stream position is left undefined.
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Only the common header and the two-byte tail value are read. Everything between them is skipped
''' by the seek.
''' </summary>
Public Class HiddenItemBlock29
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
            ' A BlockSize below 2 moves the target before the block start. A negative position
            ' makes Seek throw, which marks the block invalid. A target past the end of the stream
            ' does not throw here, but the ReadUInt16 that follows does.
            reader.BaseStream.Seek(BlockOffset + BlockSize - 2L, SeekOrigin.Begin)
            OffsetCheck = reader.ReadUInt16
        Catch
            IsValid = False
        End Try
    End Sub
End Class

#End Region


''' <summary>
''' Very rare. No Version present. Short Block. VERSION = ??. 
''' </summary>
Public Class HiddenItemBlockDocFindData
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub

End Class

''' <summary>
''' Condensed, Non-Unicode FriendlyName block. This block is paired with the 
''' FriendlyNameBlock with the nonzero Ext value in the same shortcut item.
''' VERSION = 8.
''' </summary>
Public Class HiddenItemBlockIdFolderEx
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Found in HIDDEN folder, can occur with other shortcuts. This block seems to create the 
''' associate that creates the "always there" shortcuts on the desktop: This PC,
''' Personal Folder, etc. This is a Vista SP2 to Windows 10 block and OS apparently uses
''' this Height (field):  0003a or 0019a to store a miniature of what icons were in 
''' those positions in Windows Vista SP2.  
''' </summary>
''' <remarks>
''' This block contains the information for the shell icons located on
''' the "Desktop" folder. These can be configured by right-clicking on 
''' the "Desktop" hidden folder and choosing "Properties" --> "Desktop Icon Settings"
''' from the shortcut menu. The icon item is stored in a special block called a  
''' "Junction" item or block. These are file "hard" and/or symbolic links at the NTFS 
''' file system level. Those links are stored in the Shortcuts.library-ms file as 
''' MAPI PROPs 12-16 inclusive.
''' </remarks>
Public Class HiddenItemBlockJunction
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Rare. Found after BindDataBlock. VERSION = ?. 
''' </summary>
Public Class HiddenItemBlockNavigateMarker
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub

End Class

''' <summary>
''' Found in SETTINGS SUBFOLDERS. VERSION = 9.
''' </summary>
''' <remarks>
''' Used with HIDDEN FOLDER PATHS.
''' This is the ParentFolder block found in the HIDDEN folder.
''' This section includes a guid at offset  and the path "::{59031A47-3F72-44A7-89C5-5595FE6B30EE}\OneDrive\"
''' and is paired with a FriendlyNameBlock at the end of the ItemPos section.
''' This section is never seen in the ITEMPOS section at all, only the file. =>Yes
''' </remarks>
Public Class HiddenItemBlockParentFolder
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Personalized data (not sometimes included - File Explorer options for mailbox.
''' </summary>
''' <remarks>
''' This block only occurs at the end excepting the final ITEMPOS terminator, if
''' needed. It only occurs in In Shortcuts, never in ITEMPOS files, and like block
''' 1B, has no BLOCKVERSION value.
''' </remarks>
Public Class HiddenItemBlockPersonalized
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Unknown. Short Block. VERSION = 7.
''' </summary>
Public Class HiddenItemBlockRecycle
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Rare. Directly after HiddenItem (HI) blocks and before Recycled Marker blocks. 
''' VERSION = 7.
''' </summary>
Public Class HiddenItemBlockRecycleBinOriginal
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Contains names of files deleted from the Recycle Bin. VERSION = 7.
''' </summary>
Public Class HiddenItemBlockRecycleBindData
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' This item occurs every time the settings are SAVED in the File Explorer settings
''' window. 1 time per run of OUTLOOK using explorer settings. VERSION = ?.
''' </summary>
''' <remarks>
''' If this item container block was made valid, the VERSION and loop offset must be
''' determined, and then the block offset would be 4 bytes after the 4 byte version 
''' value occurring after the block type ID, since the block type ID does not exist in 
''' the first two dword values. It is at this offset that the sixteen pairs of dword
''' values would be found, and their spacing is such that the Block size would be an 
''' accurate measure of the end of the dword pairs. This block, even if invalid 
''' contains information about the last time a configuration for the six different 
''' script-derived panes was.
''' </remarks>
Public Class HiddenItemBlockStartPaneData
    Inherits HiddenItem

    ''' <summary>
    ''' Only the common header is read. The dword pairs described above are not parsed.
    ''' </summary>
    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Rare. Found after OfficeBlock (0xE0). VERSION = 7.
''' </summary>
Public Class HiddenItemBlockUrlFragment
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub

End Class

''' <summary>
''' Found with files with a url query. VERSION = 6.
''' </summary>
Public Class HiddenItemBlockUrlQuery
    Inherits HiddenItem

    Public Overrides Sub ReadFrom(reader As BinaryReader)
        Try
            MyBase.ReadFrom(reader)
        Catch
            IsValid = False
        End Try
    End Sub
End Class
