''' <summary>
''' Builds WinForms image lists of named icons taken from the project's resources, so that other
''' code can pick an icon by a string key. GetDMFImages fills one large list on its first call and
''' keeps it in a shared field. Every later call returns that same instance without rebuilding it.
''' GetDMFStateImages builds a small, separate four-image list each time it is called. Both lists
''' use 32-bit color depth, and several keys point to the same bitmap, such as "ICPDFX" and "ICPDF",
''' or "Filter" and "NodeFilter".
''' </summary>
Public Class ImageListHelper

    ''' <summary>
    ''' Shared cache for GetDMFImages: it is Nothing until the first call, then holds the filled
    ''' list for the rest of the program's run.
    ''' </summary>
    Private Shared images As ImageList

    ''' <summary>
    ''' Returns the full icon list, building it on the first call only; the lookup keys are the
    ''' strings passed to Images.Add below.
    ''' </summary>
    Public Shared Function GetDMFImages() As ImageList
        ' Only the first call goes on to fill the list; a later call returns the cached instance
        ' at once.
        If images Is Nothing Then
            images = New ImageList()
        Else
            ' The early return skips every Add below, so a second call would not append a second
            ' copy of each image.
            Return images
        End If
        ' The depth is set before any image is added, so each image is stored at 32 bits.
        images.ColorDepth = ColorDepth.Depth32Bit

        '
        'DOCLIB
        '
        images.Images.Add("DOCLIB", My.Resources.DOCLIB)
        ' Some icons come in three forms, base, "ReadOnly" and "Grey", keyed by the base name plus
        ' a suffix: DOCLIB gets index 0, DOCLIBReadOnly 1 and DOCLIBGrey 2.
        images.Images.Add("DOCLIBReadOnly", My.Resources.DOCLIBReadOnly)
        images.Images.Add("DOCLIBGrey", My.Resources.DOCLIBGrey)

        '
        'Favorite Folder
        '
        images.Images.Add("FavoriteFolder", My.Resources.FavoriteFolder)

        '
        'FavoritesRoot
        '
        images.Images.Add("FavoritesRoot", My.Resources.FavoritesRoot)

        '
        'FOLDER
        '
        images.Images.Add("FOLDER", My.Resources.FOLDER)
        ' FOLDER lands at index 5, with FOLDERReadOnly at 6 and FOLDERGrey at 7, because indexes
        ' follow Add order; inserting a line above shifts every later index, while lookups by key
        ' are unaffected.
        images.Images.Add("FOLDERReadOnly", My.Resources.FOLDERReadOnly)
        images.Images.Add("FOLDERGrey", My.Resources.FOLDERGrey)

        '
        'ICASMX
        '
        images.Images.Add("ICASMX", My.Resources.ICASMX)

        '
        'ICASP
        '
        images.Images.Add("ICASP", My.Resources.ICASP)

        '
        'ICASPX
        '
        images.Images.Add("ICASPX", My.Resources.ICASPX)

        '
        'ICBMP
        '
        images.Images.Add("ICBMP", My.Resources.ICBMP)

        '
        'ICDOC
        '
        images.Images.Add("ICDOC", My.Resources.ICDOC)

        '
        'ICDOCX
        '
        images.Images.Add("ICDOCX", My.Resources.ICDOCX)

        '
        'ICDOT
        '
        images.Images.Add("ICDOT", My.Resources.ICDOT)

        '
        'ICDOTX
        '
        images.Images.Add("ICDOTX", My.Resources.ICDOTX)

        '
        'ICEXE
        '
        images.Images.Add("ICEXE", My.Resources.ICEXE)

        '
        'ICGEN
        '
        images.Images.Add("ICGEN", My.Resources.ICGEN)

        '
        'ICGIF
        '
        images.Images.Add("ICGIF", My.Resources.ICGIF)

        '
        'ICHTM
        '
        images.Images.Add("ICHTM", My.Resources.ICHTM)

        '
        'ICINI
        '
        images.Images.Add("ICINI", My.Resources.ICINI)

        '
        'ICJPEG
        '
        images.Images.Add("ICJPEG", My.Resources.ICJPEG)

        '
        'ICLOG
        '
        images.Images.Add("ICLOG", My.Resources.ICLOG)

        '
        'ICMSG
        '
        images.Images.Add("ICMSG", My.Resources.ICMSG)

        '
        'ICPDF
        '
        images.Images.Add("ICPDF", My.Resources.ICPDF)

        '
        'ICPDFX
        '
        images.Images.Add("ICPDFX", My.Resources.ICPDF)

        '
        'ICPOT
        '
        images.Images.Add("ICPOT", My.Resources.ICPOT)

        '
        'ICPOTX
        '
        images.Images.Add("ICPOTX", My.Resources.ICPOTX)

        '
        'ICPPS
        '
        images.Images.Add("ICPPS", My.Resources.ICPPS)

        '
        'ICPPT
        '
        images.Images.Add("ICPPT", My.Resources.ICPPT)

        '
        'ICPPTX
        '
        images.Images.Add("ICPPTX", My.Resources.ICPPTX)

        '
        'ICPUB
        '
        images.Images.Add("ICPUB", My.Resources.ICPUB)

        '
        'ICRTF
        '
        images.Images.Add("ICRTF", My.Resources.ICRTF)

        '
        'ICTIF
        '
        images.Images.Add("ICTIF", My.Resources.ICTIF)

        '
        'ICTXT
        '
        images.Images.Add("ICTXT", My.Resources.ICTXT)

        '
        'ICVSD
        '
        images.Images.Add("ICVSD", My.Resources.ICVSD)

        '
        'ICVSS
        '
        images.Images.Add("ICVSS", My.Resources.ICVSS)

        '
        'ICVST
        '
        images.Images.Add("ICVST", My.Resources.ICVST)

        '
        'ICWMV
        '
        images.Images.Add("ICWMV", My.Resources.ICWMV)

        '
        'ICWPD
        '
        images.Images.Add("ICWPD", My.Resources.ICWPD)

        '
        'ICXLS
        '
        images.Images.Add("ICXLS", My.Resources.ICXLS)

        '
        'ICXLSX
        '
        images.Images.Add("ICXLSX", My.Resources.ICXLSX)

        '
        'ICXLT
        '
        images.Images.Add("ICXLT", My.Resources.ICXLT)

        '
        'ICXLTX
        '
        images.Images.Add("ICXLTX", My.Resources.ICXLTX)

        '
        'ICXML
        '
        images.Images.Add("ICXML", My.Resources.ICXML)

        '
        'ICXPS
        '
        images.Images.Add("ICXPS", My.Resources.ICXPS)

        '
        'ICZIP
        '
        images.Images.Add("ICZIP", My.Resources.ICZIP)

        '
        'IMAGELIB
        '
        images.Images.Add("IMAGELIB", My.Resources.IMAGELIB)
        ' IMAGELIB uses the same base/ReadOnly/Grey key pattern as DOCLIB and FOLDER.
        images.Images.Add("IMAGELIBReadOnly", My.Resources.IMAGELIBReadOnly)
        images.Images.Add("IMAGELIBGrey", My.Resources.IMAGELIBGrey)

        '
        'loadingtreenode
        '
        images.Images.Add("loadingtreenode", My.Resources.loadingtreenode)

        '
        'PERSONALSITE
        '
        images.Images.Add("PERSONALSITE", My.Resources.PERSONALSITE)
        ' PERSONALSITE also has ReadOnly and Grey variants under the suffixed keys.
        images.Images.Add("PERSONALSITEReadOnly", My.Resources.PERSONALSITEReadOnly)
        images.Images.Add("PERSONALSITEGrey", My.Resources.PERSONALSITEGrey)

        '
        'SITECOLLECTION
        '
        images.Images.Add("SITECOLLECTION", My.Resources.SITECOLLECTION)

        '
        'SITEICON
        '
        images.Images.Add("SITEICON", My.Resources.SITEICON)
        ' SITEICON is the last icon in the list with ReadOnly and Grey variants.
        images.Images.Add("SITEICONReadOnly", My.Resources.SITEICONReadOnly)
        images.Images.Add("SITEICONGrey", My.Resources.SITEICONGrey)

        '
        'sps_logo
        '
        images.Images.Add("sps_logo", My.Resources.sps_logo)

        '
        'Workshare
        '
        images.Images.Add("Workshare", My.Resources.Workshare)

        '
        'wss_logo
        '
        images.Images.Add("wss_logo", My.Resources.wss_logo)

        '
        'ICEML
        '
        images.Images.Add("ICEML", My.Resources.ICEML)

        '
        'DWG
        '
        images.Images.Add("DWG", My.Resources.dwg)

        '
        'ACCDB
        '
        images.Images.Add("ICACCDB", My.Resources.ICACCDB)

        '
        'XSN
        '
        images.Images.Add("ICXSN", My.Resources.ICXSN)

        '
        '16doc.sp
        '
        images.Images.Add("16doc_sp", My.Resources._16doc_sp)

        '
        'datasource
        '
        images.Images.Add("datasource", My.Resources.datasource)

        '
        'ICMSI
        '
        images.Images.Add("ICMSI", My.Resources.ICMSI)

        '
        'AVI16
        '
        images.Images.Add("AVI16", My.Resources.AVI16)

        '
        'WAV16
        '
        images.Images.Add("WAV16", My.Resources.WAV16)

        'favs root
        images.Images.Add("FAVS", My.Resources.FAVS)

        'user fav library 
        images.Images.Add("FAVfolder", My.Resources.FAVfolder)

        'user fav item
        images.Images.Add("FAVIcon", My.Resources.FAVIcon)

        '
        'Filter
        '
        images.Images.Add("Filter", My.Resources.filter)

        '
        'NodeFilter
        '
        images.Images.Add("NodeFilter", My.Resources.filter)

        '
        'Overlays
        '
        images.Images.Add("CheckoutOverlay", My.Resources.checkoutoverlay)
        ' In this group the key does not always match the resource name: "RecordOverlay" is loaded
        ' from declarerecorditemhs.
        images.Images.Add("RecordOverlay", My.Resources.declarerecorditemhs)
        images.Images.Add("LinkOverlay", My.Resources.linkoverlay)
        images.Images.Add("LockOverlay", My.Resources.lockoverlay)


        'TermStore
        images.Images.Add("TermSet", My.Resources.EMMTermSet)
        ' These keys differ from their resources: "TermSet" is loaded from EMMTermSet and
        ' "TermNodeFilter" from mdnvalueselected.
        images.Images.Add("Term", My.Resources.Term)
        images.Images.Add("TermNodeFilter", My.Resources.mdnvalueselected)

        'add maxlink icon
        images.Images.Add("MaxLink", My.Resources.TPMAX1)
        ' "MaxLink" and "MinLink" are loaded from TPMAX1 and TPMIN1, so a search by key will not
        ' find these resource names.
        images.Images.Add("MinLink", My.Resources.TPMIN1)

        ' Added last, so "DocSet" has the highest index in the list.
        images.Images.Add("DocSet", My.Resources.ICDOCSET)

        ' Callers all get this one shared instance, so any image a caller adds, removes or
        ' disposes is seen by every later caller.
        Return images
    End Function

    ''' <summary>
    ''' Builds a new list on every call and keeps no reference to it, so each caller owns and
    ''' manages the list it receives.
    ''' </summary>
    Public Shared Function GetDMFStateImages() As ImageList

        ' Uses the same 32-bit depth as the main list, set in the initializer before any image is
        ' added.
        Dim ui As New ImageList() With {
            .ColorDepth = ColorDepth.Depth32Bit
        }
        ' Indexes follow Add order: Filter 0, NodeFilter 1, IncludeDescendants 2,
        ' IncludeDescendantsSelected 3. "Filter" and "NodeFilter" share one bitmap and the same
        ' keys as the main list.
        ui.Images.Add("Filter", My.Resources.filter)
        ui.Images.Add("NodeFilter", My.Resources.filter)
        ui.Images.Add("IncludeDescendants", My.Resources.IncludeDescendants)
        ' This is the selected form of the IncludeDescendants icon, kept as its own key just after
        ' it.
        ui.Images.Add("IncludeDescendantsSelected", My.Resources.IncludeDescendantsSelected)

        ' The list is not cached, so two calls return two distinct lists with the same content.
        Return ui
    End Function

End Class
