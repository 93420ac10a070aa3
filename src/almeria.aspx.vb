' Declares the per-request state of a web page class that assembles telephone dialing rules:
' session and form inputs, carrier codes, rule fragments, localized label text, database handles
' and boilerplate HTML. Apart from field initializers, nothing here runs code, so values move
' between fields only through whatever code assigns them, and most start as Nothing, False or 0.
' The initializers read the version from the environment, fix the region code lists and an
' international number pattern, and build the HTML header and footer strings. ASP.NET creates a
' new page object for each request, so none of this state carries over between requests.
Imports MySqlConnector
Imports System.Web
Imports System.IO

Partial Class AlmeRia
    Inherits System.Web.UI.Page

#Region "Declarations"
#Region "Local Variables"
    Private strVersion As String = System.Environment.GetEnvironmentVariable("ALMERIA_VERSION")
    ''' <summary>
    ''' Declared without an As clause, so it takes the type of its literal: the String "1.00", not a
    ''' number.
    ''' </summary>
    Private Const cAPIVersion = "1.00"

    ''' <summary>
    ''' Thirteen two-letter codes in one comma-separated string with no spaces. Every entry is
    ''' exactly two letters, so a two-letter substring search can only land on a whole entry and
    ''' never straddles a comma.
    ''' </summary>
    Private Const cCanadaProv = "AB,BC,MB,NB,NL,NT,NS,NU,ON,PE,QC,SK,YT"

    ''' <summary>
    ''' Fifty-nine two-letter postal codes in the same no-space, comma-separated format as the
    ''' province list. The list covers DC and the territories as well as the states.
    ''' </summary>
    Private Const cUSStates = "AL,AK,AS,AZ,AR,CA,CO,CT,DE,DC,FM,FL,GA,GU,HI,ID,IL,IN,IA,KS,KY,LA,ME,MH,MD,MA,MI,MN,MS,MO,MT,NE,NV,NH,NJ,NM,NY,NC,ND,MP,OH,OK,OR,PW,PA,PR,RI,SC,SD,TN,TX,UT,VT,VI,VA,WA,WV,WI,WY"

    ''' <summary>
    ''' This constant has no access modifier, so as a class member it is Private. It holds 25
    ''' two-letter codes, and CA appears both here and in the state list, so a code has to be
    ''' checked against the list that fits its context.
    ''' </summary>
    Const cNANPACountries = "AI,AN,AS,BA,BD,BM,BV,CA,CQ,DM,DR,GN,GU,JM,KA,LC,MP,PR,RT,SM,TC,TT,US,VI,ZF"

    'ASPX Session Variables
    Protected strUserFirstName As String
    ''' <summary>
    ''' Protected rather than Private, so classes deriving from this page, including a markup page
    ''' that inherits it, can read these fields. Each is Nothing until assigned.
    ''' </summary>
    Protected strUserLastName As String
    Protected strLoginID As String
    Protected strUserID As String
    Protected strUserEmail As String

    'Form Variables
    Protected strCountryID As String
    Protected strRegionID As String
    Protected strCity As String
    Protected strStateProv As String
    Protected strNPA As String          'Area Code
    ''' <summary>
    ''' The Input and non-Input fields are separate variables, so assigning one leaves the other
    ''' unchanged.
    ''' </summary>
    Protected strInputNPA As String
    Protected strNXX As String       'Exchange
    Protected strInputNXX As String
    Protected strNPANXX As String       'Exchange
    Protected strGWType As String

    'CarrierCodes
    Protected strCarrierCode As String
    ''' <summary>
    ''' There are seven carrier-code strings: a general one plus before and after variants for
    ''' national, mobile and international calls. Each stays Nothing until set, which concatenates
    ''' as empty text.
    ''' </summary>
    Protected strPreNatCarrierCode As String
    Protected strPostNatCarrierCode As String
    Protected strPreMobCarrierCode As String
    Protected strPostMobCarrierCode As String
    Protected strPreIntCarrierCode As String
    Protected strPostIntCarrierCode As String

    'Input variables
    Protected str7Digit As String
    Protected strSIPTrunk As String
    Protected strBlockPrem As String
    Protected strExtAccessNum As String
    Protected strEmail As String

    'WorkFile Rules
    Protected strRawFileCache As String
    Protected strLine As String
    ''' <summary>
    ''' Despite its prefix, arrLine is a single String, not an array, so it has to be split before
    ''' it can be treated as a list of fields.
    ''' </summary>
    Protected arrLine As String
    Protected strCustomRule As String
    Protected strNamePrefix As String
    Protected strNANPADialing As String
    Protected strSimpleRules As String
    Protected strEnglishRules As String
    Protected strFileCache As String
    Protected strNormLocalFileCache As String
    Protected strCallerID As String
    Protected strlocalNormRules As String
    Protected strLocalRoutes As String

    'Dialing Rules
    Protected strRuleBase As String
    ''' <summary>
    ''' These rule fragments have no initializer, so building a rule from them with &amp; before
    ''' they are assigned gives empty segments rather than an error.
    ''' </summary>
    Protected strLocalRuleBase As String
    Protected strNationalRuleBase As String
    Protected strTollFreeRuleBase As String
    Protected strTollFreePrefix As String
    Protected strPremiumRuleBase As String
    Protected strPremiumPrefix As String
    Protected strServiceNormRule As String
    Protected strOutboundTransRuleSuffix As String

    'Generated Rule Definitions
    Protected strMobileRuleBase As String
    Protected strMobileCustomRoute As String
    Protected strMobilePrefix As String
    Protected strMobilePrefixTrans As String
    Protected strMobileTrans As String
    Protected strMobileTransLocalPreAC As String
    Protected strMobileTransLocalPostAC As String
    Protected strMobileNormTrans As String
    Protected strMobileTransPattern As String
    Protected strMobileTransRepl As String
    Protected strInternationalCode As String
    Protected strNationalCode As String
    Protected strOutboundNatCode As String
    Protected strPrefixRequired As String
    Protected strExtensions As String
    Protected strCallPark As String
    Protected strCallParkStart As String
    Protected strCallParkEnd As String
    Protected strBlockCallID As String
    Protected strBlockCallIDCode As String
    Protected strBlockCallIDPattern As String
    Protected strBlockCallIDRepl As String

    'Localization Variables
    Protected strSiteInput As String
    Protected strCountryName As String
    Protected strISOLangCode As String
    Protected strMSLangCode As String
    Protected strCountryCode As String
    Protected strInternationalRoute As String 'Abbreviation
    Protected strInternal As String
    Protected strLocal As String
    Protected strNational As String
    Protected strInternational As String
    Protected strMobile As String
    Protected strTollFree As String
    Protected strPremium As String
    Protected strService As String
    Protected strExtension As String
    Protected strAllCalls As String
    Protected strBlockID As String
    Protected strInvalidSite As String
    Protected strNormFor As String
    Protected strRouteFor As String
    Protected strLocRouting As String
    Protected strNormRules As String
    Protected strNoMedPool As String
    Protected strNoPSTNGW As String
    Protected strRemove As String
    Protected strAdd As String
    Protected strAnd As String
    Protected strFor As String
    Protected strSelectEntry As String
    Protected strLocalList As String
    Protected strMobileList As String
    Protected strNationalList As String
    Protected strInternationalList As String
    Protected strAllCallsList As String
    Protected strLocationName As String
    Protected strCountryAC As String
    Protected strCountry As String
    Protected strAllow As String
    Protected strCallsFrom As String
    Protected strOutbound As String
    Protected strAnnouncement As String
    Protected strGeneratedBy As String
    Protected strTermsofService As String
    ''' <summary>
    ''' The three JSON cache strings start as Nothing, just like the plain-text file caches above
    ''' them.
    ''' </summary>
    Protected strJSONNormRuleCache As String
    Protected strJSONRouteCache As String
    Protected strJSONTransRuleCache As String


    'Global List Variables
    Protected strFullFolderName As String
    Protected strSQL As String
    ''' <summary>
    ''' Each of these Object arrays is declared with () and no bounds, so it is Nothing until
    ''' assigned or ReDim'd. Reading its Length or any element before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Protected arrCustomNormRule() As Object
    Protected arrCustomNormTranslation() As Object
    Protected arrCustomNormSuffix() As Object
    Protected arrCustomTrunkPattern() As Object
    Protected arrCustomTrunkTranslation() As Object
    Protected arrCustomTrunkSuffix() As Object
    Protected arrPremNumStart() As Object
    Protected arrPremNumEnd() As Object
    ''' <summary>
    ''' Unlike the arrays above, arrLocalCache is a plain Object with no array parentheses.
    ''' </summary>
    Protected arrLocalCache As Object

    'Boolean Variables
    Protected bNatCodeinDisplay As Boolean
    ''' <summary>
    ''' Booleans default to False, so every flag reads as off until code sets it.
    ''' </summary>
    Protected bLocalDialing As Boolean
    Protected bNANPA As Boolean
    Protected bSkipRangeCheck As Boolean
    Protected bCustomNormRules As Boolean
    Protected bCustomTrunkRules As Boolean
    Protected b7Digit As Boolean

    'Generated File Variables And Objects
    Protected RawFile, CombinedFile As Object
    ''' <summary>
    ''' The MySqlConnector connection starts as Nothing and has to be created and opened before any
    ''' command can run on it.
    ''' </summary>
    Protected DBO As MySqlConnection
    ''' <summary>
    ''' All five names share the Object type from the single As clause.
    ''' </summary>
    Protected Command, SQLReader, RS, rsCountryInfo, rsPremium As Object
    Protected dStartTime As DateTime
    ''' <summary>
    ''' Both counters start at 0.
    ''' </summary>
    Protected iCSCombinedCount As Integer
    Protected iRuleSetID As Integer

    'File Location and Jurisdictions
    Protected strDialRuleDir As String = "/var/www/rulesets"

    ''' <summary>
    ''' Group 1 tries the country-code alternatives left to right, so any number starting with 1 or
    ''' 7 takes a one-digit code. After that, an optional 0 is skipped and group 2 takes the
    ''' remaining 5 to 14 digits. For example, 4402071234567 fails 1, 7, 2[07], 3[0-46] and 39\d,
    ''' matches 4[013-9] as 44, drops the 0, and leaves 2070123456-style group 2 of 2071234567
    ''' (2+1+10 = 13 digits). The pattern has no anchors, so it can also match digits inside a
    ''' longer string.
    ''' </summary>
    Protected strInternationalNormRuleBase As String = "(1|7|2[07]|3[0-46]|39\d|4[013-9]|5[1-8]|6[0-6]|8[1246]|9[0-58]|2[1235689]\d|24[013-9]|242\d|3[578]\d|42\d|5[09]\d|6[789]\d|8[035789]\d|9[679]\d)(?:0)?(\d{5,14})"

    'Boiler Plate
    Protected strCopyright As String = " | " & strGeneratedBy & " AlmeRia.example v." & strVersion & " on " & Year(Now) & "-" & MonthName(Month(Now), True) & "-" & Right("0" & DatePart("d", Now()), 2)
    ''' <summary>
    ''' The header ends with BODY and an H3 still open, so the next text written becomes the page
    ''' heading and has to be followed by a closing H3 before any other content.
    ''' </summary>
    Protected strHTMLHeader As String = "<HTML><HEAD><title>AlmeRia.example Code</title>" &
        "<meta http-equiv='Content-type' content='text/html;charset=utf-8'>" &
        "<meta name='robots' content='noindex'>" &
        "<STYLE type='text/css'> body {font-family: Arial, Helvetica, Geneva, SunSans-Regular, sans-serif;color: black; font-size: 10pt;} a {color #0560A6; text-decoration none;} a:hover {text-decoration: underline;} p {margin: 0.4em 0.1em;} ol {margin: 0.1em 0em 0em 2em;} td {font-size 11pt; font-weight bold; vertical-align: middle} #tdC {font-size: 10pt; font-weight: bold; vertical-align: middle;} #TableContact {border-style: solid;} h3 {color: #12A5F4; text-align: center; margin-bottom: 0.1em;} .buttonlink {color:#fff; background-color:#12A5F4; border-color:#12A5F4; padding: 10px 40px; border-radius: 25px;text-decoration:none;} .buttonlink:hover{background-color:#12A5F4;border-color:#12A5F4;text-decoration:none;}</STYLE>" &
        "</HEAD>" &
        "<BODY><H3>"

    ''' <summary>
    ''' The footer closes the form, BODY and HTML elements, so it has to be the last thing written.
    ''' Its form posts to an external donation service, and the hidden field carries an opaque
    ''' encoded payload that is sent unchanged.
    ''' </summary>
    Protected strHTMLFooter As String = "<P>Please read and ensure you adhere to the <a href='/termsofservice.htm' target='_blank'>Terms of Service</A> before using this ruleset.</P>" &
        "<P>Please consider donating to help maintain service availability.</P>" &
        "<p><form action='https://www.paypal.com/cgi-bin/webscr' method='post'><input type='hidden' name='cmd' value='_s-xclick'><input type='hidden' name='encrypted' value='-----BEGIN PKCS7-----MIIHNwYJKoZIhvcNAQcEoIIHKDCCByQCAQExggEwMIIBLAIBADCBlDCBjjELMAkGA1UEBhMCVVMxCzAJBgNVBAgTAkNBMRYwFAYDVQQHEw1Nb3VudGFpbiBWaWV3MRQwEgYDVQQKEwtQYXlQYWwgSW5jLjETMBEGA1UECxQKbGl2ZV9jZXJ0czERMA8GA1UEAxQIbGl2ZV9hcGkxHDAaBgkqhkiG9w0BCQEWDXJlQHBheXBhbC5jb20CAQAwDQYJKoZIhvcNAQEBBQAEgYBCaOTwF1NXfz0JZuAqYkdaZUoJL4M/dEgcEE1n5SW8BDxYzQapcD5Q7jM/K+j+gLEzCspDDFhNOQCSrfNFJYWztjx6fLhvVZnvmvsTm7WTmOiVga6XQKLtc4TKZ/g0V0RxBOftTTSQSgE6Oxc2/8Dv/BF9XYv4PxJ4lPYGeIip7DELMAkGBSsOAwIaBQAwgbQGCSqGSIb3DQEHATAUBggqhkiG9w0DBwQI5ZBeKjAO3kCAgZByWBcmW8ZIE7qdEBxZ6DZwLpWWMLWbmXb6AyiwXBghCq4xPKeOz4mT4bDX9rZGdaWZUgOYKWG0JoKxblnRqfzsDaM+HExNivqDzHrZ+CHs0abjo/JMOWve25TesNqcf2TE2uDy/F62kyYiQmvgpdSbvZ1Q9XvvrmwYjjdbd1n5j0zeqNa7AxbdAApyQk+aQX+gggOHMIIDgzCCAuygAwIBAgIBADANBgkqhkiG9w0BAQUFADCBjjELMAkGA1UEBhMCVVMxCzAJBgNVBAgTAkNBMRYwFAYDVQQHEw1Nb3VudGFpbiBWaWV3MRQwEgYDVQQKEwtQYXlQYWwgSW5jLjETMBEGA1UECxQKbGl2ZV9jZXJ0czERMA8GA1UEAxQIbGl2ZV9hcGkxHDAaBgkqhkiG9w0BCQEWDXJlQHBheXBhbC5jb20wHhcNMDQwMjEzMTAxMzE1WhcNMzUwMjEzMTAxMzE1WjCBjjELMAkGA1UEBhMCVVMxCzAJBgNVBAgTAkNBMRYwFAYDVQQHEw1Nb3VudGFpbiBWaWV3MRQwEgYDVQQKEwtQYXlQYWwgSW5jLjETMBEGA1UECxQKbGl2ZV9jZXJ0czERMA8GA1UEAxQIbGl2ZV9hcGkxHDAaBgkqhkiG9w0BCQEWDXJlQHBheXBhbC5jb20wgZ8wDQYJKoZIhvcNAQEBBQADgY0AMIGJAoGBAMFHTt38RMxLXJyO2SmS+Ndl72T7oKJ4u4uw+6awntALWh03PewmIJuzbALScsTS4sZoS1fKciBGoh11gIfHzylvkdNe/hJl66/RGqrj5rFb08sAABNTzDTiqqNpJeBsYs/c2aiGozptX2RlnBktH+SUNpAajW724Nv2Wvhif6sFAgMBAAGjge4wgeswHQYDVR0OBBYEFJaffLvGbxe9WT9S1wob7BDWZJRrMIG7BgNVHSMEgbMwgbCAFJaffLvGbxe9WT9S1wob7BDWZJRroYGUpIGRMIGOMQswCQYDVQQGEwJVUzELMAkGA1UECBMCQ0ExFjAUBgNVBAcTDU1vdW50YWluIFZpZXcxFDASBgNVBAoTC1BheVBhbCBJbmMuMRMwEQYDVQQLFApsaXZlX2NlcnRzMREwDwYDVQQDFAhsaXZlX2FwaTEcMBoGCSqGSIb3DQEJARYNcmVAcGF5cGFsLmNvbYIBADAMBgNVHRMEBTADAQH/MA0GCSqGSIb3DQEBBQUAA4GBAIFfOlaagFrl71+jq6OKidbWFSE+Q4FqROvdgIONth+8kSK//Y/4ihuE4Ymvzn5ceE3S/iBSQQMjyvb+s2TWbQYDwcp129OPIbD9epdr4tJOUNiSojw7BHwYRiPh58S1xGlFgHFXwrEBb3dgNbMUa+u4qectsMAXpVHnD9wIyfmHMYIBmjCCAZYCAQEwgZQwgY4xCzAJBgNVBAYTAlVTMQswCQYDVQQIEwJDQTEWMBQGA1UEBxMNTW91bnRhaW4gVmlldzEUMBIGA1UEChMLUGF5UGFsIEluYy4xEzARBgNVBAsUCmxpdmVfY2VydHMxETAPBgNVBAMUCGxpdmVfYXBpMRwwGgYJKoZIhvcNAQkBFg1yZUBwYXlwYWwuY29tAgEAMAkGBSsOAwIaBQCgXTAYBgkqhkiG9w0BCQMxCwYJKoZIhvcNAQcBMBwGCSqGSIb3DQEJBTEPFw0xMjAxMTMyMzIyMzdaMCMGCSqGSIb3DQEJBDEWBBTbbu20RtIlmIJfrLH9iz2xFrD6DjANBgkqhkiG9w0BAQEFAASBgLH7+WXj1zFUBlVuWVE2VeSmIFWF649QMEi9xRyhmuRG+PLtDA6vSTayVuGzCLeYXhoWTtdvAj8lEOciSyMPVu1GyYb5smWXVf1t4fislyF3Z/JPKiMHjfFQ5KMu0Jj0ADu5HENIxyzxC4n90qkrhmcbHGL/6oMqzXoewAY1y5Kl-----END PKCS7-----'>" &
        "<input type='image' style='width: 13em; height: auto;' src='https://www.paypalobjects.com/en_US/i/btn/btn_donateCC_LG.gif' border='none' name='PayPal' alt='PayPal - The safer, easier way to pay online!'>" &
        "<img alt='' border='none' src='https://www.paypalobjects.com/en_US/i/scr/pixel.gif' width='1' height='1'>" &
        "</form></p></body></html>"

#End Region
#End Region

End Class
