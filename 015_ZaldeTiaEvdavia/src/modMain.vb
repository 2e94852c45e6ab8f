Imports System.IO
Imports Microsoft.Win32

Module modMain


#Region "Constants"

    ''' <summary>
    ''' Milliseconds passed to WaitForExit, so 20000 is 20 seconds per certmgr or CasPol run. When
    ''' the wait ends, the code carries on whether or not the child process has exited.
    ''' </summary>
    Private Const TIMEOUT As Integer = 20000

    ' Paths
    Private Const CASPOL_PATH As String = "\Microsoft.NET\Framework\v4.0.30319\CasPol.exe"
    ''' <summary>
    ''' -machine targets the machine policy level, and -pub -hex makes group membership depend on
    ''' the publisher certificate that follows as hex bytes. SUFFIX supplies the FullTrust
    ''' permission set and the -n switch, and AddTrustedPublisher appends the group name directly
    ''' after it.
    ''' </summary>
    Private Const CASPOL_ARGS_PREFIX As String = "-machine -addgroup 1 -pub "
    Private Const CASPOL_ARGS_SUFFIX As String = "FullTrust -n "
    ''' <summary>
    ''' Each -hex constant holds one whole certificate as hex text and is passed unchanged to
    ''' AddTrustedPublisher. The name suffix that goes with each certificate is fixed in
    ''' SetEvdaviaTrusted and SetEvdaviaVerisignTrusted: this one gets no suffix and the next gets
    ''' "1".
    ''' </summary>
    Private Const CASPOL_ARGS_HEX1 As String = "-hex 308203BE30820327A0030201020210476BD894FCBBA5F737CE303EEA4A7586300D06092A864886F70D01010505003055310B3009060355040613025A4131253023060355040A131C54686177746520436F6E73756C74696E67202850747929204C74642E311F301D0603550403131654686177746520436F6465205369676E696E67204341301E170D3037303830383030303030305A170D3039303830373233353935395A308186310B3009060355040613025A41311630140603550408130D4B77617A756C75204E6174616C310F300D0603550407130644757262616E311B3019060355040A1312416C6368656D6578202850747929204C746431143012060355040B130B446576656C6F706D656E74311B301906035504031312416C6368656D6578202850747929204C746430820122300D06092A864886F70D01010105000382010F003082010A0282010100B0D5C0E8A8BE420B20421F1F051FF09A863A9BA1093ED4275E85DBFEAAA763D42C2BAF9E32DC9717D646BBFD18159B5F1A09803CF9474627C6E43467817F8D084A66BB4D83A2DC43A67731B2E58BB860D4A62F0FCB54794FE9089D08C7D384ED4861589A7AB5E36E42D913345948944503B2FF63602990C99E023BEB18789F91BB1F83FEE9132B30F97E286280774BA5FE99D5422A5DA159292B57EF61889664265C701AB908F1F234483BBBAD36F7493A41C1E9728085A90223FA01C95B98CAF6DA1D23EA06C2C438664F474164BA8A0C051FBCF8FC6200934F772017EC59C8042707BC569478DDC643EF25CBDE5A280E5AD4FBD08CE37A3360B2DFFB059F2F0203010001A381D83081D5300C0603551D130101FF04023000303E0603551D1F043730353033A031A02F862D687474703A2F2F63726C2E7468617774652E636F6D2F546861777465436F64655369676E696E6743412E63726C301F0603551D250418301606082B06010505070303060A2B060104018237020116301D0603551D0404163014300E300C060A2B06010401823702011603020780303206082B0601050507010104263024302206082B060105050730018616687474703A2F2F6F6373702E7468617774652E636F6D301106096086480186F8420101040403020410300D06092A864886F70D010105050003818100967BDEBE8AD7CF72323CC7DFC35426D63F00B5EEB43BA4EF60B7A9BCDBB61BF0260DFE4FE6E6D3B49B4592589714C4DCDE49BF9F9DAD8A504DFF7169C774D8C4E00983CADE31160EC12EB9E69278BA37D9026AD5A66DEB4A1BB5CA6204B8B7EA132DC045682214EE4A955F7C563EAF8F4FD363A1C843DE72C751676F854B7F57 "
    Private Const CASPOL_ARGS_HEX2 As String = "-hex 308203BE30820327A00302010202106A63C34193DB176B023699E150B02A36300D06092A864886F70D01010505003055310B3009060355040613025A4131253023060355040A131C54686177746520436F6E73756C74696E67202850747929204C74642E311F301D0603550403131654686177746520436F6465205369676E696E67204341301E170D3039303831313030303030305A170D3131303830373233353935395A308186310B3009060355040613025A41311630140603550408130D4B77617A756C75204E6174616C310F300D0603550407130644757262616E311B3019060355040A1312416C6368656D6578202850747929204C746431143012060355040B130B444556454C4F504D454E54311B301906035504031312416C6368656D6578202850747929204C746430820122300D06092A864886F70D01010105000382010F003082010A0282010100B8DE1C6C8D0C2C97E20DF76A9E62EACD7770227FCEB370F0F9736A3BE2AE69D09E0386991A45401E566F2440ED69279E0FC4C834C769D9594C069C6976DCB89AF9CA149D6F3F8325EEB41E870DAA97E038E293F17C7016D1E96737718B3072434737E3F87C38D281E4686B377F8661F215E276D33EAA24650E94A061D8D40153AABB18BF6BB26319421D455187B4546B19D3360EC0441C1D87C1C28FD2046D11059751338F8C4DCC300B0C5511054CD919E20064395C90C424E9D493035C1AADD099441B8F688EB7493728A2DFF80D6F52E37F291792AFE8B22881872C26707BCF74C503A839F36D32CC39909FF682D1C48B8E045D371D6E074BD401A66F175D0203010001A381D83081D5300C0603551D130101FF04023000303E0603551D1F043730353033A031A02F862D687474703A2F2F63726C2E7468617774652E636F6D2F546861777465436F64655369676E696E6743412E63726C301F0603551D250418301606082B06010505070303060A2B060104018237020116301D0603551D0404163014300E300C060A2B06010401823702011603020780303206082B0601050507010104263024302206082B060105050730018616687474703A2F2F6F6373702E7468617774652E636F6D301106096086480186F8420101040403020410300D06092A864886F70D0101050500038181006909010566A702797B273D33F45D249F380E7E4DA560E90E84824F81134DCA1A9150DEE24C6F706F108D4B1BA3DEF03405BFB0296514CD131257696C9E81D1D7F02279819A1DBC6D0D0CC43816AFF3B3C6F8A2A8786250F0988AB44C0C7FFE839E16372DBF0A42EA285EAB6DA950E4F7AEEC55FE67271AE1EFC8250E7A4A085D "
    Private Const CASPOL_ARGS_HEXVERI As String = "-hex 30820502308203EAA003020102021058177057D232E217D770FB44755E0A01300D06092A864886F70D01010505003081B6310B300906035504061302555331173015060355040A130E566572695369676E2C20496E632E311F301D060355040B1316566572695369676E205472757374204E6574776F726B313B3039060355040B13325465726D73206F66207573652061742068747470733A2F2F7777772E766572697369676E2E636F6D2F7270612028632930393130302E06035504031327566572695369676E20436C617373203320436F6465205369676E696E6720323030392D32204341301E170D3130303330393030303030305A170D3131303330393233353935395A3081BF310B3009060355040613025A41311730150603550408130E4B77612D5A756C75204E6174616C310F300D0603550407130644757262616E311B3019060355040A1412416C6368656D6578202850747929204C7464313E303C060355040B13354469676974616C20494420436C6173732033202D204D6963726F736F667420536F6674776172652056616C69646174696F6E207632310C300A060355040B1403522644311B301906035504031412416C6368656D6578202850747929204C746430819F300D06092A864886F70D010101050003818D0030818902818100B4355F967623567765CAF5D53073F3448CF7038123CB5806E3EEC683C5FD21CD593B8DB0319C800A62177BDECCDAB46F212CEE9F8F247B8777EF2DBB3E1E9FFA884EACF5B21AAD5DC33D117E585F3CF7BF5DE091D1F6D905C7F74661DB307434296B12395D70DFDA04CEE98C54AC7C28469CC98EE2D5920BE3A5251F77E0139D0203010001A38201833082017F30090603551D1304023000300E0603551D0F0101FF04040302078030440603551D1F043D303B3039A037A0358633687474703A2F2F637363332D323030392D322D63726C2E766572697369676E2E636F6D2F435343332D323030392D322E63726C30440603551D20043D303B3039060B6086480186F84501071703302A302806082B06010505070201161C68747470733A2F2F7777772E766572697369676E2E636F6D2F72706130130603551D25040C300A06082B06010505070303307506082B0601050507010104693067302406082B060105050730018618687474703A2F2F6F6373702E766572697369676E2E636F6D303F06082B060105050730028633687474703A2F2F637363332D323030392D322D6169612E766572697369676E2E636F6D2F435343332D323030392D322E636572301F0603551D2304183016801497D06BA82670C8A13F941F082DC4359BA4A11EF2301106096086480186F84201010404030204103016060A2B06010401823702011B040830060101000101FF300D06092A864886F70D01010505000382010100116CA3FDAEB250C523F16AC68918AC6E2809243CC77F055ED52586F0F18222529C8DF9046C0E0017DE752E137B6EE70D98E994AE13B91995978924B11EC10DD456560EED6D3F79EDC1AC5B3FEDBE51F34A0C1DE8C15144C4FC0674D1F2D1E68F17E409907EA0B1C41DFF8BFD02346ED307FB8F8B8E2C2A9EC99BF9EF05E2DE5C745CF9ECD6F46CAD67B41B9A0470E92607F5F6F5B76CC65D43FDEE6B37347D6083716E8FD46F6ABE975C93D860CFCC6EDDBB7477B43C35AA9E9E60F0250B5ACDA2891EF7218363A279A308847C8D5FB287DC20D35E1062E59D8C497250BE81CE3408A5C490DDD715D70C2ED24F4F9175A0EAEB5336A05E2CC2EDFA6F8521ABD6 "
    ''' <summary>
    ''' Used by SetEvdaviaVerisignTrusted with the suffix "2014VERI". The constant after it goes
    ''' with "2017VERI".
    ''' </summary>
    Private Const CASPOL_ARGS_HEXVERI_2014 As String = "-hex 3082057C30820464A00302010202104EE9811108D1F4C87D93344636C716C5300D06092A864886F70D01010505003081B4310B300906035504061302555331173015060355040A130E566572695369676E2C20496E632E311F301D060355040B1316566572695369676E205472757374204E6574776F726B313B3039060355040B13325465726D73206F66207573652061742068747470733A2F2F7777772E766572697369676E2E636F6D2F727061202863293130312E302C06035504031325566572695369676E20436C617373203320436F6465205369676E696E672032303130204341301E170D3131303230343030303030305A170D3134303330383233353935395A3081BF310B3009060355040613025A41311730150603550408130E4B77612D5A756C75204E6174616C310F300D0603550407130644757262616E311B3019060355040A1412416C6368656D6578202850747929204C7464313E303C060355040B13354469676974616C20494420436C6173732033202D204D6963726F736F667420536F6674776172652056616C69646174696F6E207632310C300A060355040B1403522644311B301906035504031412416C6368656D6578202850747929204C746430820122300D06092A864886F70D01010105000382010F003082010A0282010100C55C601F19816A6D3E78536EB2C67F5E860C7F43F7BCD2F606992398A86D91EB61C3F0CD93321EDADE2EE5F478C8DEE88F375E16BDEA9D7DB67A616A18BA493642D683F5355CAC80C915ACD57FAC7084EB1A24CAE3AB3588FCEF1BDF9CE4110A7A5D539AA35DC154C7C6C2C390B45F59FFCFCAB65894832E83BB03999F4FCA4DCD66E905151AC79D274174074EB82B2FE1CB4C40FF97F7270A3A95C3EEF3FDC4414D7DB714FF7035085CAA95142C43EC5A847F1734D576A3E3A1E96C089953D800C510A98252A3A23F3B3FDE36C39DEC1BB9AFBC6E70427B56821AFDBB88E57DD71828C97DBC71E1E46F0FC4CE5441FF51865EBB7E4CB35308245949562A76090203010001A382017B3082017730090603551D1304023000300E0603551D0F0101FF04040302078030400603551D1F043930373035A033A031862F687474703A2F2F637363332D323031302D63726C2E766572697369676E2E636F6D2F435343332D323031302E63726C30440603551D20043D303B3039060B6086480186F84501071703302A302806082B06010505070201161C68747470733A2F2F7777772E766572697369676E2E636F6D2F72706130130603551D25040C300A06082B06010505070303307106082B0601050507010104653063302406082B060105050730018618687474703A2F2F6F6373702E766572697369676E2E636F6D303B06082B06010505073002862F687474703A2F2F637363332D323031302D6169612E766572697369676E2E636F6D2F435343332D323031302E636572301F0603551D23041830168014CF99A9EA7B26F44BC98E8FD7F00526EFE3D2A79D301106096086480186F84201010404030204103016060A2B06010401823702011B040830060101000101FF300D06092A864886F70D0101050500038201010060772A65E75437692D17106AE1A235A255066398EE8280634A5BFDE3A32B45D7268614080DD57FDD814535745EDF45D676D0178D04FB513331F1B0BC50744E3D8586B1B1929D77E5EC63006518225269F58E371610217C20F198E436234BD4F3AF2D7AF9F0E6E94FEAC612B1FFBB315E7AA4DA0A07DDC7094D6F3EE9E0168A7D88DED7F1F5E1DC5B49C986A5FD17E222CB499B4F90E362A5D00C3C68589EEA878EEA5D01992C472C45C8D7C599B55DB65E59669D5946599BBA79ACE2F26695566A976B2A2326795299B13AE7DBB84F6429A3F721514E65C7C9A2EDBD389677CDECA691354ABD878F337B28889BBF2E962B16BE3583E7BFFF642A85DFF466F42E "
    Private Const CASPOL_ARGS_HEXVERI_2017 As String = "-hex 3082057830820460A0030201020210545F5A20C2BA91042B1F55BF121F75B2300D06092A864886F70D01010505003081B4310B300906035504061302555331173015060355040A130E566572695369676E2C20496E632E311F301D060355040B1316566572695369676E205472757374204E6574776F726B313B3039060355040B13325465726D73206F66207573652061742068747470733A2F2F7777772E766572697369676E2E636F6D2F727061202863293130312E302C06035504031325566572695369676E20436C617373203320436F6465205369676E696E672032303130204341301E170D3134303230353030303030305A170D3137303230343233353935395A3081BB310B3009060355040613025A41311730150603550408130E4B77612D5A756C75204E6174616C310F300D0603550407130644757262616E3120301E060355040A14175361676520416C6368656D6578202850747929204C7464313E303C060355040B13354469676974616C20494420436C6173732033202D204D6963726F736F667420536F6674776172652056616C69646174696F6E2076323120301E060355040314175361676520416C6368656D6578202850747929204C746430820122300D06092A864886F70D01010105000382010F003082010A02820101009CB152AA80B29812C386C55E9ED366D7EA4C5EB064E9A5D0CFF34B42321B9308FECEB3350032E6CF77AB2687422EDA1F3C6851A5BBC12B9858C1917DC113A32A73F1EF0557E7CD6987490D55CD89D29DBA20F0488261829E66FABF2555427F72E3080F00177039C0A6FED3D254384D7B4C15695C820088321A1F0D0279002261965BC0A744ABF37674B32EA311A38B07E6EF2AD688DEF05ABEC135670388EA236ED6CC1C2A56ACD7CCC14B70790ED227F8E2924F693A35D8041F830982641248E55F89BA8DEBD6FCF2F4E18CED8A737E7760E770BE669AA72F8B4F26888FB719A086F523C370E97D1F4161AC59DFFEEB5E682E67767FCA9395FEC1E1D95EA57D0203010001A382017B3082017730090603551D1304023000300E0603551D0F0101FF04040302078030400603551D1F043930373035A033A031862F687474703A2F2F637363332D323031302D63726C2E766572697369676E2E636F6D2F435343332D323031302E63726C30440603551D20043D303B3039060B6086480186F84501071703302A302806082B06010505070201161C68747470733A2F2F7777772E766572697369676E2E636F6D2F72706130130603551D25040C300A06082B06010505070303307106082B0601050507010104653063302406082B060105050730018618687474703A2F2F6F6373702E766572697369676E2E636F6D303B06082B06010505073002862F687474703A2F2F637363332D323031302D6169612E766572697369676E2E636F6D2F435343332D323031302E636572301F0603551D23041830168014CF99A9EA7B26F44BC98E8FD7F00526EFE3D2A79D301106096086480186F84201010404030204103016060A2B06010401823702011B040830060101000101FF300D06092A864886F70D01010505000382010100EBB9A8A5003DBE9A73458150D379AA93BB18D238A2433E750BB5DFF25B0405B2BFE25C8F0388A3B2938428B961D6E80C993600D49DBDE9CEE904F50E22F2CB776AE4A3DCB840EC47F4F934357DA480985A8A6B4D1E4A5110A600C49DD92049D5CF0690C473EEEB7C3C9E2EB6D923E9858288C84AD5737F2D9BF5B4D3977F355BB74390672F7E7F760A6782ECB25012FF77A29D45EE8AA68C603FC09E70CD4A51FB37ED7504D7EFBD0511535FA4FAD64A04D3395347A9B1218F9B77FD35B5CF83F1B31ED4ECF38E05FE64197AA1DC4DE6BE6DC16A0CB0FBA4C7971BFE7CB4ACEC59273013376C0362BF280697F0B2E12032CCF0B8E8FFF930C933449F3B08A514 "
    ''' <summary>
    ''' Default value for CaspolPublisherName. SetEvdaviaTrusted also searches for this constant
    ''' directly when it checks whether the first group exists.
    ''' </summary>
    Private Const CASPOL_DEFAULT_NAME As String = "Evdavia"

    ''' <summary>
    ''' Shown only after -V has turned RunSilent off. Main then waits on Console.ReadLine before
    ''' exiting.
    ''' </summary>
    Private Const EXIT_MESSAGE As String = "Press Any Key"

#End Region


#Region "Member Variables"

    ''' <summary>
    ''' Main sets this to True before parsing. When it is False, the standard output of each
    ''' external tool is echoed to the console and Main pauses at the end.
    ''' </summary>
    Private gBlnRunSilent As Boolean
    ''' <summary>
    ''' Cached application folder. Once it is read through AppPath it ends in a backslash. A null or
    ''' empty value means it is refilled from the AppDomain base directory on the next read.
    ''' </summary>
    Private gstrAppPath As String

    ''' <summary>
    ''' Name given to CasPol's -n switch. A per-certificate suffix is appended to it for each group
    ''' added.
    ''' </summary>
    Private gStrCaspolPublisherName As String
    ''' <summary>
    ''' Full path to CasPol.exe. Main sets it before any argument is handled, so the -TRUSTALL and
    ''' -TRUSTRESET handlers and every later step see the same value.
    ''' </summary>
    Private gStrCaspolPath As String

    ''' <summary>
    ''' Step switches. All four start False and are turned on by -I, -VERI, -EXCEL and -AUDITOR.
    ''' Main acts on them in the order they are declared here.
    ''' </summary>
    Private gBlnInstallCertificate As Boolean
    Private gBlnTrustVerisignCertificate As Boolean
    Private gBlnInstallExcelPropagation As Boolean
    Private gBlnInstallAuditorExcelPropagation As Boolean

#End Region


#Region "Properties"

    Public Property RunSilent As Boolean
        Get
            Return gBlnRunSilent
        End Get
        Set(ByVal Value As Boolean)
            gBlnRunSilent = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is filled on first read: an empty or null field becomes the AppDomain base
    ''' directory, with a backslash added if one is missing. For example, "C:\Setup" becomes
    ''' "C:\Setup\", and "C:\Setup\" is kept as it is.
    ''' </summary>
    Public Property AppPath As String
        Get
            If String.IsNullOrEmpty(gstrAppPath) Then
                gstrAppPath = AppDomain.CurrentDomain.BaseDirectory
                ' Indexing the last character relies on BaseDirectory being non-empty.
                Dim LastChar As Char = gstrAppPath(gstrAppPath.Length - 1)
                If LastChar <> "\" Then
                    gstrAppPath += "\"
                End If
            End If
            Return gstrAppPath
        End Get
        Set(ByVal value As String)
            ' The value is stored as given, so callers must add the trailing backslash themselves.
            ' An empty string does not stick: the next read refills it from the base directory.
            gstrAppPath = value
        End Set
    End Property

    Public Property CaspolPublisherName As String
        Get
            Return gStrCaspolPublisherName
        End Get
        Set(ByVal value As String)
            gStrCaspolPublisherName = value
        End Set
    End Property

    Public Property CaspolPath As String
        Get
            Return gStrCaspolPath
        End Get
        Set(ByVal value As String)
            gStrCaspolPath = value
        End Set
    End Property

    Public Property InstallCertificate As Boolean
        Get
            Return gBlnInstallCertificate
        End Get
        Set(ByVal value As Boolean)
            gBlnInstallCertificate = value
        End Set
    End Property

    Public Property TrustVerisignCertificate As Boolean
        Get
            Return gBlnTrustVerisignCertificate
        End Get
        Set(ByVal value As Boolean)
            gBlnTrustVerisignCertificate = value
        End Set
    End Property

    Public Property InstallExcelPropagation As Boolean
        Get
            Return gBlnInstallExcelPropagation
        End Get
        Set(ByVal value As Boolean)
            gBlnInstallExcelPropagation = value
        End Set
    End Property

    Public Property InstallAuditorExcelPropagation As Boolean
        Get
            Return gBlnInstallAuditorExcelPropagation
        End Get
        Set(ByVal value As Boolean)
            gBlnInstallAuditorExcelPropagation = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub Main(ByVal args() As String)
        ' True means the install steps below run. Only ProcessArgs can change it, and only when an
        ' argument list is given.
        Dim BlnTerminate As Boolean = True
        Try
            ' Default arguments values
            RunSilent = True
            CaspolPublisherName = CASPOL_DEFAULT_NAME
            InstallCertificate = False
            TrustVerisignCertificate = False
            InstallExcelPropagation = False
            InstallAuditorExcelPropagation = False

            ' Set path to caspol command (Mono has no SystemDirectory: %SystemRoot%\System32 stands for it)
            Dim StrPath As String = If(System.Environment.SystemDirectory <> "", System.Environment.SystemDirectory, Environment.GetEnvironmentVariable("SystemRoot") & "\System32")
            ' Cutting at the last backslash climbs one folder. For example, "C:\Windows\System32"
            ' becomes "C:\Windows".
            StrPath = StrPath.Substring(0, StrPath.LastIndexOf("\"))
            ' With the example above, the result is
            ' "C:\Windows\Microsoft.NET\Framework\v4.0.30319\CasPol.exe". The CasPol steps check
            ' that this file exists before using it.
            CaspolPath = StrPath + CASPOL_PATH

            ' Run
            If args.Length > 0 Then
                ' Returns False when -TRUSTALL or -TRUSTRESET is given. In that case nothing below
                ' runs, including the exit pause. With no arguments the flag stays True, so a bare
                ' run only performs SetEvdaviaTrusted.
                BlnTerminate = ProcessArgs(args)
            End If

            If BlnTerminate Then

                ' Install Evdavia Certificate
                If InstallCertificate Then
                    ' Store installs come before the CasPol groups in this sequence. This call has
                    ' no File.Exists guard, so a missing certmgr.exe throws and ends the run in
                    ' the catch below.
                    InstallEvdaviaCertificate()
                End If

                ' Set frtust for Evdavia code group
                SetEvdaviaTrusted()

                ' Install Evdavia Verisign Certificate
                If TrustVerisignCertificate Then
                    ' The one -VERI switch drives both the certificate-store install and the two
                    ' CasPol groups for the 2014 and 2017 certificates.
                    InstallEvdaviaVerisignCertificate()
                    SetEvdaviaVerisignTrusted()
                End If

                ' Install Excel VSTO Propagation Manifest Entry
                If InstallExcelPropagation Then
                    ' Each call writes its own set of keys for one Office version. An exception
                    ' inside one call is swallowed there, so the next version is still attempted.
                    InstallExcelPropagationEntries("2007")
                    InstallExcelPropagationEntries("2010")
                    InstallExcelPropagationEntries("2013")
                End If

                ' Install Excel VSTO Propagation Manifest Entry
                If InstallAuditorExcelPropagation Then
                    ' Same pattern for the second add-in. Its 64-bit check looks for its own
                    ' folder, so the two add-ins can take different branches on the same machine.
                    InstallAuditorExcelPropagationEntries("2007")
                    InstallAuditorExcelPropagationEntries("2010")
                    InstallAuditorExcelPropagationEntries("2013")
                End If

                ' The pause happens only after every enabled step has finished. It is skipped when
                ' an exception jumps to the catch.
                If Not RunSilent Then
                    Console.WriteLine()
                    Console.WriteLine(EXIT_MESSAGE)
                    Console.ReadLine()
                End If
            End If

        Catch ex As Exception
            ' This catches failures to start certmgr or CasPol, registry errors from the
            ' trust-level switches, and path-handling errors. The dialog appears even in silent
            ' mode. The Excel registry methods swallow their own errors, so those never reach this
            ' catch.
            MsgBox(ex.Message, vbExclamation, "ZaldeTia")
        End Try
    End Sub

    ''' <summary>
    ''' Runs certmgr.exe from the application folder three times. It adds the root, the intermediate
    ''' and the publisher certificate files to the local machine's Root, CA and TrustedPublisher
    ''' stores, in that order.
    ''' </summary>
    Private Sub InstallEvdaviaCertificate()

        Dim Process As Process
        Dim ProcessInfo As ProcessStartInfo
        ' -c marks the file as a certificate, -s names a system store, and -r localMachine selects
        ' the machine location. The file path is quoted so that an AppPath containing spaces stays
        ' one argument.
        Dim rootArgs As String = "-add """ + AppPath + "thawteRoot.cer"" -c -s -r localMachine Root"
        Dim intermediateArgs As String = "-add """ + AppPath + "thawteIntermediate.cer"" -c -s -r localMachine CA"
        Dim trustArgs As String = "-add """ + AppPath + "evdavia_digital_cert.cer"" -c -s -r localMachine TrustedPublisher"
        Dim strOut As String

        ' Add root certificate
        ProcessInfo = New ProcessStartInfo(AppPath + "certmgr.exe", rootArgs)
        ' Shell execute is turned off because output redirection requires it. The redirected
        ' output is read only after WaitForExit has returned or timed out.
        ProcessInfo.UseShellExecute = False
        ProcessInfo.RedirectStandardOutput = True
        Process = Process.Start(ProcessInfo)
        Process.WaitForExit(TIMEOUT)
        If Not RunSilent Then
            strOut = Process.StandardOutput.ReadToEnd()
            Console.WriteLine(strOut)
        End If

        ' Add intermediate certificate
        ProcessInfo = New ProcessStartInfo(AppPath + "certmgr.exe", intermediateArgs)
        ProcessInfo.UseShellExecute = False
        ProcessInfo.RedirectStandardOutput = True
        Process = Process.Start(ProcessInfo)
        Process.WaitForExit(TIMEOUT)
        If Not RunSilent Then
            strOut = Process.StandardOutput.ReadToEnd()
            Console.WriteLine(strOut)
        End If

        ' Add trusted publisher certificate
        ProcessInfo = New ProcessStartInfo(AppPath + "certmgr.exe", trustArgs)
        ProcessInfo.UseShellExecute = False
        ProcessInfo.RedirectStandardOutput = True
        Process = Process.Start(ProcessInfo)
        Process.WaitForExit(TIMEOUT)
        If Not RunSilent Then
            strOut = Process.StandardOutput.ReadToEnd()
            Console.WriteLine(strOut)
        End If

    End Sub

    Private Sub InstallEvdaviaVerisignCertificate()

        ' Only one certificate file is added here, straight into TrustedPublisher. No root or
        ' intermediate file is installed by this step.
        Dim CmdArgs As String = "-add """ + AppPath + "EvdaviaVerisign.cer"" -c -s -r localMachine TrustedPublisher"

        ' If certmgr.exe is absent this step is skipped silently. SetEvdaviaVerisignTrusted still
        ' runs afterwards.
        If File.Exists(AppPath + "certmgr.exe") Then
            Dim ProcessInfo As ProcessStartInfo = New ProcessStartInfo(AppPath + "certmgr.exe", CmdArgs)
            ProcessInfo.UseShellExecute = False
            ProcessInfo.RedirectStandardOutput = True
            Dim Process As Process = Process.Start(ProcessInfo)
            Process.WaitForExit(TIMEOUT)
            If Not RunSilent Then
                Dim strOut As String = Process.StandardOutput.ReadToEnd()
                Console.WriteLine(strOut)
            End If
        End If

    End Sub

    Private Function ProcessArgs(ByVal args() As String) As Boolean

        ' Once either trust-level switch sets this to False, it never turns back. The loop still
        ' handles later arguments, so "-TRUSTRESET -V" sets RunSilent to False even though Main
        ' then runs nothing.
        Dim BlnExecutionStatus As Boolean = True

        For Each item As String In args
            ' The trimmed copy is used only to choose a case. The -N and -PATH values below are
            ' cut from item.
            Dim strArg As String = Trim(item)

            ' Only an exact match on the trimmed argument selects a case; -N carries its name joined to it.
            Select Case If(strArg.StartsWith("-N"), "-N", strArg)
                Case "-V"
                    RunSilent = False
                Case "-N"
                    ' Mid is 1-based, so position 3 starts right after "-N": "-NTeam" gives
                    ' "Team". A bare "-N" yields an empty string, and the current name is kept.
                    Dim strTemp As String = Mid(item, 3)
                    If Not String.IsNullOrEmpty(strTemp) Then
                        CaspolPublisherName = strTemp
                    End If
                Case "-I"
                    InstallCertificate = True
                Case "-VERI"
                    TrustVerisignCertificate = True
                Case "-EXCEL"
                    InstallExcelPropagation = True
                Case "-AUDITOR"
                    InstallAuditorExcelPropagation = True
                Case "-TRUSTALL"
                    ' The registry change happens at once, during parsing, before any install
                    ' step. If both switches appear, the values written last win, because both
                    ' write the same key.
                    EnableAllTrustLevels()
                    BlnExecutionStatus = False
                Case "-TRUSTRESET"
                    ResetInternetTrustLevel()
                    BlnExecutionStatus = False
            End Select

            ' This is checked outside the Select Case, whose exact-match cases never see
            ' "-PATH...". Mid from position 6 skips the five characters of "-PATH". For example,
            ' -PATH"D:\Kit" gives "D:\Kit" with its quotes, the quotes are then stripped to leave
            ' D:\Kit, and a backslash is added.
            If strArg.StartsWith("-PATH") Then
                AppPath = Mid(item, 6)
                ' If nothing follows -PATH, the setter has just stored an empty string. Reading it
                ' back here refills the field with the base directory, so a bare -PATH keeps the
                ' default folder.
                AppPath = AppPath.Replace("""", String.Empty)
                Dim LastChar As Char = AppPath(AppPath.Length - 1)
                If LastChar <> "\" Then
                    AppPath += "\"
                End If
            End If

        Next

        ' True unless a trust-level switch was seen. Main treats False as "stop after parsing".
        Return BlnExecutionStatus

    End Function

    Private Function DoesCASPOLEntryExist(ByVal ID As String) As Boolean
        Dim BlnExist As Boolean = False
        ' -ld asks CasPol to list the code groups with their descriptions. The groups added by
        ' AddTrustedPublisher are given no description, so the check looks for the name followed
        ' by the no-description marker.
        Dim CmdArgs As String = "-ld"
        Dim PI As ProcessStartInfo = New ProcessStartInfo(CaspolPath, CmdArgs)
        PI.UseShellExecute = False
        PI.RedirectStandardOutput = True
        PI.WindowStyle = ProcessWindowStyle.Hidden
        PI.CreateNoWindow = True
        Dim P As Process = Process.Start(PI)
        ' ReadToEnd returns only when CasPol closes its output, so the whole listing is in hand
        ' before the search, without a separate WaitForExit.
        Dim Output As String = P.StandardOutput.ReadToEnd()
        ' The colon right after the ID keeps similar names apart. Searching for "Evdavia" does not
        ' match the line for "Evdavia1", because that line has "1:" where the search expects ":".
        If Output.Contains(ID + ": @@No Description@@") Then
            BlnExist = True
        End If
        Return BlnExist
    End Function

    ''' <summary>
    ''' Does nothing, and shows no message, when CasPol.exe is not at CaspolPath.
    ''' </summary>
    Private Sub SetEvdaviaTrusted()
        ' Set trust for Evdavia code group
        If File.Exists(CaspolPath) Then

            ' CasPol's policy-change prompt is switched off so that the -addgroup calls below do
            ' not wait for a yes or no answer. It is switched back on after both checks.
            ToggleCaspolPrompting(False)

            ' Each group is added only if its name is not already listed, so running the tool
            ' again does not add duplicate groups. The first certificate gets no suffix and the
            ' second gets "1".
            If Not DoesCASPOLEntryExist(CASPOL_DEFAULT_NAME) Then
                AddTrustedPublisher(CASPOL_ARGS_HEX1)
            End If

            If Not DoesCASPOLEntryExist("Evdavia1") Then
                AddTrustedPublisher(CASPOL_ARGS_HEX2, "1")
            End If

            ToggleCaspolPrompting(True)

        End If
    End Sub

    Private Sub SetEvdaviaVerisignTrusted()
        ' Set trust for Evdavia Verisign code group
        If File.Exists(CaspolPath) Then

            ' Same prompting bracket as in SetEvdaviaTrusted. Each -addgroup call needs prompting
            ' off.
            ToggleCaspolPrompting(False)

            ' For example, the default name plus "2014VERI" gives "Evdavia2014VERI".
            If Not DoesCASPOLEntryExist("Evdavia2014VERI") Then
                AddTrustedPublisher(CASPOL_ARGS_HEXVERI_2014, "2014VERI")
            End If

            ' Checked separately from the 2014 group, so a machine that already has one of the two
            ' groups gets only the missing one.
            If Not DoesCASPOLEntryExist("Evdavia2017VERI") Then
                AddTrustedPublisher(CASPOL_ARGS_HEXVERI_2017, "2017VERI")
            End If

            ToggleCaspolPrompting(True)

        End If

    End Sub

    Private Sub ToggleCaspolPrompting(ByVal enabled As Boolean)
        ' IIf evaluates both strings and returns Object, which is converted to String on
        ' assignment. True gives "-pp on" and False gives "-pp off".
        Dim CmdArgs As String = IIf(enabled, "-pp on", "-pp off")
        Dim PI As ProcessStartInfo = New ProcessStartInfo(CaspolPath, CmdArgs)
        PI.WindowStyle = ProcessWindowStyle.Hidden
        PI.CreateNoWindow = True
        Dim P As Process = Process.Start(PI)
        ' This waits with no time limit, unlike the TIMEOUT used elsewhere, so the add calls start
        ' only after CasPol has finished changing the prompt setting.
        P.WaitForExit()
    End Sub

    Private Sub AddTrustedPublisher(ByVal Hex As String, Optional ByVal ID As String = "")
        ' Builds, for example, "-machine -addgroup 1 -pub -hex <cert> FullTrust -n Evdavia1". The
        ' new group goes under label 1, the root of the machine policy tree. The prefix and each
        ' hex constant end in a space so the parts join correctly. The name is not quoted, so a
        ' name containing spaces reaches CasPol as several arguments.
        Dim CmdArgs As String = CASPOL_ARGS_PREFIX + Hex + CASPOL_ARGS_SUFFIX + CaspolPublisherName + ID
        Dim Process As Process
        Dim ProcessInfo As ProcessStartInfo
        ProcessInfo = New ProcessStartInfo(CaspolPath, CmdArgs)
        ProcessInfo.UseShellExecute = False
        ProcessInfo.RedirectStandardOutput = True
        ProcessInfo.WindowStyle = ProcessWindowStyle.Hidden
        ProcessInfo.CreateNoWindow = True
        Process = Process.Start(ProcessInfo)
        ' The result of the add is not checked here. When the run is not silent, CasPol's own
        ' output is the only report.
        Process.WaitForExit(TIMEOUT)
        If Not RunSilent Then
            Dim strOut As String = Process.StandardOutput.ReadToEnd()
            Console.WriteLine(strOut)
        End If
    End Sub

    ''' <summary>
    ''' Writes string values for all five zones under the .NET TrustManager PromptingLevel key in
    ''' HKLM, setting every zone to "Enabled".
    ''' </summary>
    Private Sub EnableAllTrustLevels()

        Dim RegKey As RegistryKey
        Dim REGPATH As String = "SOFTWARE\MICROSOFT\.NETFramework\Security\TrustManager\PromptingLevel"

        ' CreateSubKey opens the key if it exists and creates it otherwise, so the values are
        ' written either way. It needs write access to HKLM, and a failure propagates to Main's
        ' catch.
        RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(REGPATH)
        RegKey.SetValue("MyComputer", "Enabled")
        RegKey.SetValue("LocalIntranet", "Enabled")
        RegKey.SetValue("Internet", "Enabled")
        RegKey.SetValue("TrustedSites", "Enabled")
        RegKey.SetValue("UntrustedSites", "Enabled")
        RegKey.Close()

    End Sub

    ''' <summary>
    ''' Same five writes as EnableAllTrustLevels, except for the Internet zone.
    ''' </summary>
    Private Sub ResetInternetTrustLevel()

        Dim RegKey As RegistryKey
        Dim REGPATH As String = "SOFTWARE\MICROSOFT\.NETFramework\Security\TrustManager\PromptingLevel"

        RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(REGPATH)
        RegKey.SetValue("MyComputer", "Enabled")
        RegKey.SetValue("LocalIntranet", "Enabled")
        ' This is the only value that differs from EnableAllTrustLevels: the Internet zone gets
        ' "AuthenticodeRequired" instead of "Enabled".
        RegKey.SetValue("Internet", "AuthenticodeRequired")
        RegKey.SetValue("TrustedSites", "Enabled")
        RegKey.SetValue("UntrustedSites", "Enabled")
        RegKey.Close()

    End Sub

    Private Sub InstallExcelPropagationEntries(ByVal Version As String)

        ' Fixed paths on drive C. Which path is used depends only on whether the add-in folder
        ' exists under the "(x86)" path. When it does not, the X64Path branch is taken.
        Dim X64Path As String = "C:\Program Files\Common Files\"
        Dim X86Path As String = "C:\Program Files (x86)\Common Files\"

        ' Check is 64bit machine with a browser install.
        Dim BlnIs64Bit As Boolean = False
        ' If the existence check throws, BlnIs64Bit stays False and the method goes on with the
        ' X64Path branch.
        Try
            If System.IO.Directory.Exists(X86Path + "BIGenerator") Then
                BlnIs64Bit = True
            End If
        Catch ex As Exception
        End Try

        ' Everything below shares one empty catch. An exception stops the remaining writes for
        ' this version, keeps whatever was already written, and is not reported to Main.
        Try

            Dim RegKey As RegistryKey
            Dim RegistryUserSettingsPath As String
            Const REGPATH2007 As String = "SOFTWARE\Microsoft\Office\12.0\User Settings\BIGenerator\"
            Const REGPATH2010 As String = "SOFTWARE\Microsoft\Office\14.0\User Settings\BIGenerator\"
            Const REGPATH2013 As String = "SOFTWARE\Microsoft\Office\15.0\User Settings\BIGenerator\"
            Const REGPATH64_2007 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\12.0\User Settings\BIGenerator\"
            Const REGPATH64_2010 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\14.0\User Settings\BIGenerator\"
            Const REGPATH64_2013 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\15.0\User Settings\BIGenerator\"
            Const REGOFFICEPATH2007 As String = "Create\Software\Microsoft\Office\Excel\Addins\BIGenerator"
            Const REGVSTOPATH2007 As String = "Create\Software\Microsoft\VSTO\Security\Inclusion\499d863f-4081-4f75-82e5-90e2522ce4b2"
            Const REGVSTOPATH2010 As String = "Create\Software\Microsoft\VSTO\Security\Inclusion\7aa55fe4-a7f8-488c-8340-47a02456356b"

            ' Select Registry Path based on Excel version
            RegistryUserSettingsPath = REGPATH2007
            ' The 2007 path is assigned before this chain, so an unrecognised Version keeps it.
            ' "2007", "2010" and "2013" map to the Office 12.0, 14.0 and 15.0 user-settings keys.
            If Version = "2007" Then
                RegistryUserSettingsPath = REGPATH2007
            ElseIf Version = "2010" Then
                RegistryUserSettingsPath = REGPATH2010
            ElseIf Version = "2013" Then
                RegistryUserSettingsPath = REGPATH2013
            End If

            ' Wow6432Node is the 32-bit view of HKLM on 64-bit Windows. These paths are written
            ' only when BlnIs64Bit is True, in addition to the plain paths.
            Dim RegistryUserSettingsPath64 As String = REGPATH64_2007
            If Version = "2007" Then
                RegistryUserSettingsPath64 = REGPATH64_2007
            ElseIf Version = "2010" Then
                RegistryUserSettingsPath64 = REGPATH64_2010
            ElseIf Version = "2013" Then
                RegistryUserSettingsPath64 = REGPATH64_2013
            End If

            ' ' Set fake counter so that Propagation Manifest is used
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath)
            ' CreateSubKey makes the whole path if it is missing. This DWORD sits on the
            ' user-settings key itself, one level above the Create subtree written next.
            RegKey.SetValue("Count", 1, Microsoft.Win32.RegistryValueKind.DWord)
            RegKey.Close()

            ' ' Set fake counter so that Propagation Manifest is used
            If BlnIs64Bit Then
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath64)
                RegKey.SetValue("Count", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegKey.Close()
            End If

            ' Set VSTO Manifest
            Dim RegistryOfficePath As String = REGOFFICEPATH2007
            ' The "|vstolocal" suffix after the manifest path tells VSTO to load the add-in from
            ' that folder. The same value is written to both registry views.
            Dim VSTODeploymentManifestPath As String = ""
            If BlnIs64Bit Then
                VSTODeploymentManifestPath = X86Path + "BIGenerator\ZenlaLin.vsto|vstolocal"
            Else
                VSTODeploymentManifestPath = X64Path + "BIGenerator\ZenlaLin.vsto|vstolocal"
            End If
            ' The key is the version's user-settings root plus REGOFFICEPATH2007; for "2010", that
            ' is REGPATH2010 followed by REGOFFICEPATH2007. The 2007-named constant is used for
            ' every version.
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath + RegistryOfficePath)
            RegKey.SetValue("CommandLineSafe", 1, Microsoft.Win32.RegistryValueKind.DWord)
            RegKey.SetValue("Description", "BI Generator", Microsoft.Win32.RegistryValueKind.String)
            RegKey.SetValue("FriendlyName", "BI Generator", Microsoft.Win32.RegistryValueKind.String)
            ' LoadBehavior 3 asks Office to load the add-in at startup. CommandLineSafe and the
            ' two name strings are written as fixed values.
            RegKey.SetValue("LoadBehavior", 3, Microsoft.Win32.RegistryValueKind.DWord)
            RegKey.SetValue("Manifest", VSTODeploymentManifestPath, Microsoft.Win32.RegistryValueKind.String)
            RegKey.Close()

            ' Set VSTO Manifest
            If BlnIs64Bit Then
                ' The 64-bit view gets exactly the same add-in values, including the same manifest
                ' path.
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath64 + RegistryOfficePath)
                RegKey.SetValue("CommandLineSafe", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegKey.SetValue("Description", "BI Generator", Microsoft.Win32.RegistryValueKind.String)
                RegKey.SetValue("FriendlyName", "BI Generator", Microsoft.Win32.RegistryValueKind.String)
                RegKey.SetValue("LoadBehavior", 3, Microsoft.Win32.RegistryValueKind.DWord)
                RegKey.SetValue("Manifest", VSTODeploymentManifestPath, Microsoft.Win32.RegistryValueKind.String)
                RegKey.Close()
            End If

            ' Set VSTO Security Inclusion
            Dim RegistryVSTOPath As String = REGVSTOPATH2007
            ' In this third chain, "2013" returns at once. Version 2013 therefore gets the Count
            ' and add-in keys but no inclusion entry. Any other unrecognised Version keeps the
            ' 2007 inclusion subkey.
            If Version = "2007" Then
                RegistryVSTOPath = REGVSTOPATH2007
            ElseIf Version = "2010" Then
                RegistryVSTOPath = REGVSTOPATH2010
            ElseIf Version = "2013" Then
                Return
            End If

            ' Points at the same file as the manifest path chosen above, written as a file: URI
            ' with forward slashes and without the "|vstolocal" suffix.
            Dim URL As String = ""
            If BlnIs64Bit Then
                URL = "file:///C:/Program Files (x86)/Common Files/BIGenerator/ZenlaLin.vsto"
            Else
                URL = "file:///C:/Program Files/Common Files/BIGenerator/ZenlaLin.vsto"
            End If

            ' Public key in RSAKeyValue XML form. It is stored unchanged next to the Url, so the
            ' inclusion entry pairs the manifest location with this key.
            Const PubKey As String = "<RSAKeyValue><Modulus>xVxgHxmBam0+eFNussZ/XoYMf0P3vNL2BpkjmKhtkethw/DNkzIe2t4u5fR4yN7ojzdeFr3qnX22emFqGLpJNkLWg/U1XKyAyRWs1X+scITrGiTK46s1iPzvG9+c5BEKel1TmqNdwVTHxsLDkLRfWf/PyrZYlIMug7sDmZ9Pyk3NZukFFRrHnSdBdAdOuCsv4ctMQP+X9ycKOpXD7vP9xEFNfbcU/3A1CFyqlRQsQ+xahH8XNNV2o+Oh6WwImVPYAMUQqYJSo6I/Oz/eNsOd7Bu5r7xucEJ7VoIa/buI5X3XGCjJfbxx4eRvD8TOVEH/UYZeu35Ms1MIJFlJVip2CQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

            ' The inclusion entry goes under the same Create subtree as the add-in key, below the
            ' version's user-settings root.
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath + RegistryVSTOPath)
            RegKey.SetValue("PublicKey", PubKey, Microsoft.Win32.RegistryValueKind.String)
            RegKey.SetValue("Url", URL, Microsoft.Win32.RegistryValueKind.String)
            RegKey.Close()

            ' Mirrors the inclusion entry into the 32-bit registry view under the same condition
            ' as the other 64-bit writes.
            If BlnIs64Bit Then
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath64 + RegistryVSTOPath)
                RegKey.SetValue("PublicKey", PubKey, Microsoft.Win32.RegistryValueKind.String)
                RegKey.SetValue("Url", URL, Microsoft.Win32.RegistryValueKind.String)
                RegKey.Close()
            End If


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Follows InstallExcelPropagationEntries step by step, changing only the folder, the manifest
    ''' file name, the user-settings subkey and the description text. The inclusion GUID subkeys and
    ''' the public key are identical, so a change to one method's logic usually needs the same
    ''' change here.
    ''' </summary>
    Private Sub InstallAuditorExcelPropagationEntries(ByVal Version As String)

        Dim X64Path As String = "C:\Program Files\Common Files\"
        Dim X86Path As String = "C:\Program Files (x86)\Common Files\"

        ' Check is 64bit machine with a browser install.
        Dim BlnIs64Bit As Boolean = False
        Try
            ' Tests for this add-in's own folder, so the result can differ from the other method's
            ' check on the same machine.
            If System.IO.Directory.Exists(X86Path + "BIAuditor") Then
                BlnIs64Bit = True
            End If
        Catch ex As Exception
        End Try

        ' One empty catch covers all the writes below, as in the other method. A failure leaves
        ' the keys already written in place and is not reported.
        Try

            Dim RegKey As RegistryKey
            Dim RegistryUserSettingsPath As String
            Const REGPATH2007 As String = "SOFTWARE\Microsoft\Office\12.0\User Settings\BIAuditor\"
            Const REGPATH2010 As String = "SOFTWARE\Microsoft\Office\14.0\User Settings\BIAuditor\"
            Const REGPATH2013 As String = "SOFTWARE\Microsoft\Office\15.0\User Settings\BIAuditor\"
            Const REGPATH64_2007 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\12.0\User Settings\BIAuditor\"
            Const REGPATH64_2010 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\14.0\User Settings\BIAuditor\"
            Const REGPATH64_2013 As String = "SOFTWARE\Wow6432Node\Microsoft\Office\15.0\User Settings\BIAuditor\"
            Const REGOFFICEPATH2007 As String = "Create\Software\Microsoft\Office\Excel\Addins\BIAuditor"
            Const REGVSTOPATH2007 As String = "Create\Software\Microsoft\VSTO\Security\Inclusion\499d863f-4081-4f75-82e5-90e2522ce4b2"
            Const REGVSTOPATH2010 As String = "Create\Software\Microsoft\VSTO\Security\Inclusion\7aa55fe4-a7f8-488c-8340-47a02456356b"

            ' Select Registry Path based on Excel version
            RegistryUserSettingsPath = REGPATH2007
            ' Same Version mapping as the other method. An unrecognised value falls back to the
            ' 2007 user-settings path set just above.
            If Version = "2007" Then
                RegistryUserSettingsPath = REGPATH2007
            ElseIf Version = "2010" Then
                RegistryUserSettingsPath = REGPATH2010
            ElseIf Version = "2013" Then
                RegistryUserSettingsPath = REGPATH2013
            End If

            Dim RegistryUserSettingsPath64 As String = REGPATH64_2007
            If Version = "2007" Then
                RegistryUserSettingsPath64 = REGPATH64_2007
            ElseIf Version = "2010" Then
                RegistryUserSettingsPath64 = REGPATH64_2010
            ElseIf Version = "2013" Then
                RegistryUserSettingsPath64 = REGPATH64_2013
            End If

            ' ' Set fake counter so that Propagation Manifest is used
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath)
            ' Same Count value as in the other method, written on this add-in's own user-settings
            ' key.
            RegKey.SetValue("Count", 1, Microsoft.Win32.RegistryValueKind.DWord)
            RegKey.Close()

            ' ' Set fake counter so that Propagation Manifest is used
            If BlnIs64Bit Then
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath64)
                RegKey.SetValue("Count", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegKey.Close()
            End If

            ' Set VSTO Manifest
            Dim RegistryOfficePath As String = REGOFFICEPATH2007
            ' Built the same way as before: the add-in folder, then the .vsto file, then
            ' "|vstolocal", chosen by the folder check above.
            Dim VSTODeploymentManifestPath As String = ""
            If BlnIs64Bit Then
                VSTODeploymentManifestPath = X86Path + "BIAuditor\AuditorVSTO.vsto|vstolocal"
            Else
                VSTODeploymentManifestPath = X64Path + "BIAuditor\AuditorVSTO.vsto|vstolocal"
            End If
            ' The Create subpath below this add-in's user-settings root receives the same five
            ' values as the other add-in, with this add-in's description and manifest.
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath + RegistryOfficePath)
            RegKey.SetValue("CommandLineSafe", 1, Microsoft.Win32.RegistryValueKind.DWord)
            RegKey.SetValue("Description", "BI Auditor", Microsoft.Win32.RegistryValueKind.String)
            RegKey.SetValue("FriendlyName", "BI Auditor", Microsoft.Win32.RegistryValueKind.String)
            RegKey.SetValue("LoadBehavior", 3, Microsoft.Win32.RegistryValueKind.DWord)
            RegKey.SetValue("Manifest", VSTODeploymentManifestPath, Microsoft.Win32.RegistryValueKind.String)
            RegKey.Close()

            ' Set VSTO Manifest
            If BlnIs64Bit Then
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath64 + RegistryOfficePath)
                RegKey.SetValue("CommandLineSafe", 1, Microsoft.Win32.RegistryValueKind.DWord)
                RegKey.SetValue("Description", "BI Auditor", Microsoft.Win32.RegistryValueKind.String)
                RegKey.SetValue("FriendlyName", "BI Auditor", Microsoft.Win32.RegistryValueKind.String)
                RegKey.SetValue("LoadBehavior", 3, Microsoft.Win32.RegistryValueKind.DWord)
                RegKey.SetValue("Manifest", VSTODeploymentManifestPath, Microsoft.Win32.RegistryValueKind.String)
                RegKey.Close()
            End If

            ' Set VSTO Security Inclusion
            Dim RegistryVSTOPath As String = REGVSTOPATH2007
            If Version = "2007" Then
                RegistryVSTOPath = REGVSTOPATH2007
            ElseIf Version = "2010" Then
                ' The inclusion subkeys are the same GUID subkeys the other method uses. Entries
                ' written there by the two add-ins share one key per version, and whichever method
                ' runs later leaves its Url.
                RegistryVSTOPath = REGVSTOPATH2010
            ElseIf Version = "2013" Then
                ' Version 2013 returns before any inclusion entry is written, exactly as in the
                ' other method.
                Return
            End If

            Dim URL As String = ""
            If BlnIs64Bit Then
                URL = "file:///C:/Program Files (x86)/Common Files/BIAuditor/AuditorVSTO.vsto"
            Else
                URL = "file:///C:/Program Files/Common Files/BIAuditor/AuditorVSTO.vsto"
            End If

            Const PubKey As String = "<RSAKeyValue><Modulus>xVxgHxmBam0+eFNussZ/XoYMf0P3vNL2BpkjmKhtkethw/DNkzIe2t4u5fR4yN7ojzdeFr3qnX22emFqGLpJNkLWg/U1XKyAyRWs1X+scITrGiTK46s1iPzvG9+c5BEKel1TmqNdwVTHxsLDkLRfWf/PyrZYlIMug7sDmZ9Pyk3NZukFFRrHnSdBdAdOuCsv4ctMQP+X9ycKOpXD7vP9xEFNfbcU/3A1CFyqlRQsQ+xahH8XNNV2o+Oh6WwImVPYAMUQqYJSo6I/Oz/eNsOd7Bu5r7xucEJ7VoIa/buI5X3XGCjJfbxx4eRvD8TOVEH/UYZeu35Ms1MIJFlJVip2CQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

            ' Writes the same public key as the other method, together with this add-in's file:
            ' URI.
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath + RegistryVSTOPath)
            RegKey.SetValue("PublicKey", PubKey, Microsoft.Win32.RegistryValueKind.String)
            RegKey.SetValue("Url", URL, Microsoft.Win32.RegistryValueKind.String)
            RegKey.Close()

            ' The 64-bit copy is written only when this add-in's folder was found under the
            ' "(x86)" path.
            If BlnIs64Bit Then
                RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryUserSettingsPath64 + RegistryVSTOPath)
                RegKey.SetValue("PublicKey", PubKey, Microsoft.Win32.RegistryValueKind.String)
                RegKey.SetValue("Url", URL, Microsoft.Win32.RegistryValueKind.String)
                RegKey.Close()
            End If


        Catch ex As Exception
        End Try

    End Sub


#End Region


End Module
