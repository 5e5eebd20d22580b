Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LibLorbeto.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;html xmlns=&quot;http://www.w3.org/1999/xhtml&quot;&gt;
        '''&lt;head&gt;
        '''  &lt;title&gt;$title&lt;/title&gt;
        '''  &lt;link rel=&quot;stylesheet&quot; href=&quot;$stylesheet&quot; type=&quot;text/css&quot;/&gt;
        '''&lt;/head&gt;
        '''&lt;body&gt;
        '''  &lt;h1&gt;$title&lt;/h1&gt;
        '''  &lt;p&gt;$content&lt;/p&gt; 
        '''&lt;/body&gt;
        '''&lt;/html&gt;.
        '''</summary>
        Friend ReadOnly Property epub_chapter_content() As String
            Get
                Return ResourceManager.GetString("epub_chapter_content", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;manifest&gt;
        '''  &lt;item id=&quot;$itemid&quot; href=&quot;$href&quot; media-type=&quot;application/xhtml+xml&quot;/&gt;
        '''&lt;/manifest&gt;
        '''&lt;spine&gt;
        '''  &lt;itemref idref=&quot;$idref&quot;/&gt;
        '''&lt;/spine&gt;.
        '''</summary>
        Friend ReadOnly Property epub_chapter_heading() As String
            Get
                Return ResourceManager.GetString("epub_chapter_heading", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to $TAB&lt;navPoint id=&quot;$navpoint&quot;&gt;
        '''  $TAB&lt;navLabel&gt;
        '''  $TAB$TAB&lt;text&gt;$title&lt;/text&gt;
        '''  $TAB&lt;/navLabel&gt;
        '''  $TAB&lt;content src=&quot;$href&quot;/&gt;
        '''$TAB&lt;/navPoint&gt;
        '''$navpointchildren.
        '''</summary>
        Friend ReadOnly Property epub_chapter_line() As String
            Get
                Return ResourceManager.GetString("epub_chapter_line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;container version=&quot;1.0&quot; xmlns=&quot;urn:oasis:names:tc:opendocument:xmlns:container&quot;&gt;
        '''  &lt;rootfiles&gt;
        '''    &lt;rootfile full-path=&quot;OEBPS/content.opf&quot; media-type=&quot;application/oebps-package+xml&quot;/&gt;
        '''  &lt;/rootfiles&gt;
        '''&lt;/container&gt;.
        '''</summary>
        Friend ReadOnly Property epub_container_file() As String
            Get
                Return ResourceManager.GetString("epub_container_file", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;head&gt;
        '''  &lt;meta name=&quot;cover&quot; content=&quot;true&quot; /&gt;
        '''&lt;/head&gt;
        '''&lt;docTitle&gt;
        '''  &lt;text&gt;Cover&lt;/text&gt;
        '''&lt;/docTitle&gt;
        '''&lt;navMap&gt;
        '''  &lt;navPoint id=&quot;chapter-1&quot;&gt;
        '''    &lt;navLabel&gt;
        '''      &lt;text&gt;Cover&lt;/text&gt;
        '''    &lt;/navLabel&gt;
        '''    &lt;content src=&quot;cover.xhtml&quot; /&gt;
        '''  &lt;/navPoint&gt;
        '''&lt;/navMap&gt;.
        '''</summary>
        Friend ReadOnly Property epub_cover_page() As String
            Get
                Return ResourceManager.GetString("epub_cover_page", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to  &lt;guide&gt;
        '''    &lt;reference type=&quot;$type&quot; title=&quot;$title&quot; href=&quot;$href&quot; /&gt;
        '''  &lt;/guide&gt;.
        '''</summary>
        Friend ReadOnly Property epub_guidelines_line() As String
            Get
                Return ResourceManager.GetString("epub_guidelines_line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;manifest&gt;
        '''  &lt;item id=&quot;$itemid&quot; href=&quot;$href&quot; media-type=&quot;image/jpeg&quot;/&gt;
        '''&lt;/manifest&gt;.
        '''</summary>
        Friend ReadOnly Property epub_image_line() As String
            Get
                Return ResourceManager.GetString("epub_image_line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to application/epub+zip.
        '''</summary>
        Friend ReadOnly Property epub_mimetype_file() As String
            Get
                Return ResourceManager.GetString("epub_mimetype_file", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to    &lt;navMap&gt;
        '''$content
        '''  &lt;/navMap&gt;.
        '''</summary>
        Friend ReadOnly Property epub_navpoints_line() As String
            Get
                Return ResourceManager.GetString("epub_navpoints_line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; standalone=&quot;yes&quot; ?&gt;
        '''&lt;ncx xmlns=&quot;http://www.daisy.org/z3986/2005/ncx/&quot; version=&quot;2005-1&quot;&gt;
        '''  &lt;head&gt;
        '''$ncxmetalines
        '''  &lt;/head&gt;
        '''  &lt;docTitle&gt;
        '''    &lt;text&gt;$title&lt;/text&gt;
        '''  &lt;/docTitle&gt;
        '''$navpoints
        '''&lt;/ncx&gt;.
        '''</summary>
        Friend ReadOnly Property epub_ncx_file() As String
            Get
                Return ResourceManager.GetString("epub_ncx_file", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; standalone=&quot;no&quot;?&gt;
        '''&lt;package xmlns=&quot;http://www.idpf.org/2007/opf&quot; xmlns:dc=&quot;http://purl.org/dc/elements/1.1/&quot; unique-identifier=&quot;$ISBN-VALUE&quot; version=&quot;2.0&quot;&gt;
        '''  &lt;metadata&gt;
        '''$metadata
        '''    &lt;dc:publisher&gt;$PUBLISHER&lt;/dc:publisher&gt;
        '''    &lt;dc:date&gt;$DATE&lt;/dc:date&gt;
        '''    &lt;dc:identifier id=&quot;$ISBN-VALUE&quot;&gt;$ISBN&lt;/dc:identifier&gt;
        '''    &lt;meta scheme=&quot;$ISBN-VALUE&quot; name=&quot;identifier&quot; content=&quot;isbn:$ISBN&quot;/&gt;
        '''$coverimagelines
        '''  &lt;/metadata&gt;
        '''  &lt;manifest&gt;
        '''    &lt;item i [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property epub_opf_template() As String
            Get
                Return ResourceManager.GetString("epub_opf_template", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;manifest&gt;
        '''  &lt;item id=&quot;css&quot; href=&quot;Styles/Book.css&quot; media-type=&quot;text/css&quot;/&gt;
        '''&lt;/manifest&gt;.
        '''</summary>
        Friend ReadOnly Property epub_stylesheet_line() As String
            Get
                Return ResourceManager.GetString("epub_stylesheet_line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 	 &lt;navPoint id=&quot;toc&quot;&gt;
        '''  &lt;navLabel&gt;  
        '''  &lt;text&gt;Contents&lt;/text&gt;  
        '''  &lt;/navLabel&gt;
        '''  &lt;content src=&quot;TOC.htm&quot;/&gt;
        '''  &lt;/navPoint&gt;
        '''$children.
        '''</summary>
        Friend ReadOnly Property epub_TOC_line() As String
            Get
                Return ResourceManager.GetString("epub_TOC_line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to HELLO“fancy”‘double’“quotes”MO‘SINGLE QUOTES’.
        '''</summary>
        Friend ReadOnly Property TestSuiteFancyQuotes() As String
            Get
                Return ResourceManager.GetString("TestSuiteFancyQuotes", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; ?&gt;
        '''&lt;!DOCTYPE chapter SYSTEM &quot;chapter.dtd&quot;&gt;
        '''&lt;chapter&gt;
        '''&lt;para&gt;HELLO&lt;/para&gt;
        '''&lt;/chapter&gt;.
        '''</summary>
        Friend ReadOnly Property TestSuiteXML() As String
            Get
                Return ResourceManager.GetString("TestSuiteXML", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property epubbase() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("epubbase", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to \b$|\ba\b|\babbr\b|\bacronym\b|\baddress\b|\barea\b|\barticle\b|\baside\b|\baudio\b|\bb$|\bb\b|\bbase\b|\bbasefont\b|\bbdi\b|\bbdo\b|\bblockquote\b|\bbody\b|\bbr\b|\bbutton\b|\bcanvas\b|\bcaption\b|\bcite\b|\bcode\b|\bcol\b|\bcolgroup\b|\bcommand\b|\bcomment\b|\bdatalist\b|\bdd\b|\bdel\b|\bdetails\b|\bdfn\b|\bdiv\b|\bdl\b|\bdt\b|\bem\b|\bembed\b|\bfieldset\b|\blegend\b|\bfigcaption\b|\bfigure\b|\bfonts\b|\bfooter\b|\bform\b|\bh1 [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property MarkupKeywords() As String
            Get
                Return ResourceManager.GetString("MarkupKeywords", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to \li$|\ri$|\fi$|\sb|\sa|\sl|\q$|\s$|\*|\b$|\i$|\strike$|\trhdr|\scaps|\outl|\shad|\plain|\v0|\dn|\up|\nosupersub|\sub|\super|\caps|\line|\ul|\ulnone|\crcbpat|\cbpat|\cchs|\cs|\f|\ql|\qr|\qj|\qc|\qd|\qa|\tab|\cb|\cf|\sect|\sbknone|\sbkcol|\sbkeven|\sbkodd|\sbkpage|\colortbl|\intbl|\pard|\stylesheet|\Title|\Author|\Subject|\yr|\mo|\dy|\hr|\chpgn|\wbmetafile|\fonttbl|\fswiss|\fmodern|\info|\*\\datafield|\repo.
        '''</summary>
        Friend ReadOnly Property RTFFormattingTags() As String
            Get
                Return ResourceManager.GetString("RTFFormattingTags", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to \address|\blockquote|\body|\bulletedlist|\caption|\col|\colgroup|\dd|\dl|\dt|\head|\img|\li|\numberedlist|\ol|\p|\table|\tbody|\td|\textarea|\tfoot|\th|\thead|\title|\tr|\ul|b|i|u|br|a|h\\d|\*|cline|exec|govde|kisaltma|margin|report|kucuk|sidebar|article|header|nav|section|video|aside|main|figure|figcaption|\rquote|\lquote|\fcs|\rdblquote|\ldblquote|Sub|Super|\page|\tab.
        '''</summary>
        Friend ReadOnly Property RTFKeywords() As String
            Get
                Return ResourceManager.GetString("RTFKeywords", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to \fcharset0|\fcharset1|\lang1033|\lang1030|\lang1031|\lang1032|\lang1034|\lang1035|\lang1036|\lang1037|\lang1038|\lang1039|\lang1040|\lang1041|\lang1042|\lang1043|\lang1044|\lang1045|\lang1046|\lang1047|\lang1048|\lang1049|\lang1050|\lang1051|\lang1052|\lang1053|\lang1054|\lang1055|\lang1056|\lang1057|\lang1058|\lang1059|\lang1060|\lang1061|\lang1062|\lang1063|\lang1064|\lang1065|\lang1066|\lang1067|\lang1068|\lang1069|\lang1070|\lang1071|\lang1072|\lang1073|\lang1074|\lang1075|\lang1076|\lang1077|\lang1078|\lang1079|\lang1080|\lang1081|\lang1082|\lang1083|\ [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property RTFLang() As String
            Get
                Return ResourceManager.GetString("RTFLang", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to \bullet|\emdash|\endash|\enspace|\qmspace|\emspace|\ldblquote|\rdblquote|\u9745.
        '''</summary>
        Friend ReadOnly Property RTFSpecialChar() As String
            Get
                Return ResourceManager.GetString("RTFSpecialChar", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
