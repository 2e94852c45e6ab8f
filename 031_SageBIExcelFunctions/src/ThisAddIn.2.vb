' Builds a shared lookup table that links each Office language identifier to a readable
' description and a short lowercase code. SetupLanguageMap, the file's one method, writes straight
' into the shared field mdictLanguageMap with one Add per language, so anything reading that map
' finds nothing until this sub has run. Each entry's value is a KeyValuePair whose Key holds the
' description text and whose Value holds the code, so a reader wanting the code takes .Value and
' one wanting the label takes .Key. Importing the MsoLanguageID enum lets every msoLanguageID
' member be written unqualified as the dictionary key.
Imports ExcelDna.Integration
Imports Microsoft.Office.Core.MsoLanguageID

Partial Public Class ThisAddIn
    Implements IExcelAddIn

    ''' <summary>
    ''' Shared and Private, so it runs without an instance and only from inside ThisAddIn; it
    ''' returns nothing and works purely by side effect on mdictLanguageMap. Entries go in with Add
    ''' rather than index assignment, so if the map is a generic Dictionary, a second call on an
    ''' already filled map throws ArgumentException at the first repeated key,
    ''' msoLanguageIDAfrikaans; call it once, or clear the map first. The listing order has no
    ''' effect on keyed lookups.
    ''' </summary>
    Private Shared Sub SetupLanguageMap()
        ' Every line below follows this shape: the enum value is the key, the pair's Key is a
        ' description that usually ends in a period, and the pair's Value is the short code.
        ' Example: looking up msoLanguageIDAfrikaans yields Key "Afrikaans." and Value "afr".
        mdictLanguageMap.Add(msoLanguageIDAfrikaans, New KeyValuePair(Of String, String)("Afrikaans.", "afr"))
        mdictLanguageMap.Add(msoLanguageIDAlbanian, New KeyValuePair(Of String, String)("Albanian.", "alb"))
        mdictLanguageMap.Add(msoLanguageIDAmharic, New KeyValuePair(Of String, String)("Amharic.", "am"))
        ' Plain Arabic and each regional Arabic entry after it share the code "ar", so only the
        ' description tells Egypt, Oman or Yemen apart; a caller that reads only .Value gets the
        ' same result for all of them.
        mdictLanguageMap.Add(msoLanguageIDArabic, New KeyValuePair(Of String, String)("Arabic.", "ar"))
        ' Regional variants use the description pattern "X as spoken in Y.", which keeps the base
        ' language name first. Example: msoLanguageIDArabicAlgeria and msoLanguageIDArabic give
        ' different Key text but the identical Value "ar".
        mdictLanguageMap.Add(msoLanguageIDArabicAlgeria, New KeyValuePair(Of String, String)("Arabic as spoken in Algeria.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicBahrain, New KeyValuePair(Of String, String)("Arabic as spoken in Bahrain.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicEgypt, New KeyValuePair(Of String, String)("Arabic as spoken in Egypt.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicIraq, New KeyValuePair(Of String, String)("Arabic as spoken in Iraq.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicJordan, New KeyValuePair(Of String, String)("Arabic as spoken in Jordan.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicKuwait, New KeyValuePair(Of String, String)("Arabic as spoken in Kuwait.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicLebanon, New KeyValuePair(Of String, String)("Arabic as spoken in Lebanon.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicLibya, New KeyValuePair(Of String, String)("Arabic as spoken in Libya.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicMorocco, New KeyValuePair(Of String, String)("Arabic as spoken in Morocco.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicOman, New KeyValuePair(Of String, String)("Arabic as spoken in Oman.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicQatar, New KeyValuePair(Of String, String)("Arabic as spoken in Qatar.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicSyria, New KeyValuePair(Of String, String)("Arabic as spoken in Syria.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicTunisia, New KeyValuePair(Of String, String)("Arabic as spoken in Tunisia.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicUAE, New KeyValuePair(Of String, String)("Arabic as spoken in the United Arab Emirates.", "ar"))
        mdictLanguageMap.Add(msoLanguageIDArabicYemen, New KeyValuePair(Of String, String)("Arabic as spoken in Yemen.", "ar"))
        ' Codes in this table vary in length, from two to four characters: "ar" above, "arm" here,
        ' "maly" for Malayalam further down. A consumer must not assume a fixed width when storing
        ' or slicing these values.
        mdictLanguageMap.Add(msoLanguageIDArmenian, New KeyValuePair(Of String, String)("Armenian.", "arm"))
        mdictLanguageMap.Add(msoLanguageIDAssamese, New KeyValuePair(Of String, String)("Assamese.", "as"))
        ' The two Azeri script variants take "cyr" and "la" rather than a shared Azeri code, so
        ' here the code follows the script. "la" is also the Value for Latin further down, so
        ' msoLanguageIDAzeriLatin and msoLanguageIDLatin return the same code.
        mdictLanguageMap.Add(msoLanguageIDAzeriCyrillic, New KeyValuePair(Of String, String)("Azeri-Cyrillic.", "cyr"))
        mdictLanguageMap.Add(msoLanguageIDAzeriLatin, New KeyValuePair(Of String, String)("Azeri-Latin.", "la"))
        mdictLanguageMap.Add(msoLanguageIDBasque, New KeyValuePair(Of String, String)("Basque.", "ba"))
        ' Belgian Dutch reuses "du", the same code as plain Dutch further down, and Belgian French
        ' reuses "fr"; the country appears only in the description.
        mdictLanguageMap.Add(msoLanguageIDBelgianDutch, New KeyValuePair(Of String, String)("Belgian Dutch.", "du"))
        mdictLanguageMap.Add(msoLanguageIDBelgianFrench, New KeyValuePair(Of String, String)("Belgian French.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDBengali, New KeyValuePair(Of String, String)("Bengali.", "be"))
        mdictLanguageMap.Add(msoLanguageIDBosnian, New KeyValuePair(Of String, String)("Bosnian.", "bo"))
        ' Brazilian Portuguese gets "br", while plain Portuguese further down gets "por", so this
        ' is one of the few regional variants given a code of its own instead of its base
        ' language's code.
        mdictLanguageMap.Add(msoLanguageIDBrazilianPortuguese, New KeyValuePair(Of String, String)("Brazilian Portuguese.", "br"))
        mdictLanguageMap.Add(msoLanguageIDBulgarian, New KeyValuePair(Of String, String)("Bulgarian.", "bul"))
        mdictLanguageMap.Add(msoLanguageIDBurmese, New KeyValuePair(Of String, String)("Burmese.", "bur"))
        ' The enum member is msoLanguageIDBelarusian while the stored description reads
        ' "Byelorussian."; code that matches on description text has to use the spelling stored
        ' here, not the enum name.
        mdictLanguageMap.Add(msoLanguageIDBelarusian, New KeyValuePair(Of String, String)("Byelorussian.", "by"))
        mdictLanguageMap.Add(msoLanguageIDCatalan, New KeyValuePair(Of String, String)("Catalan.", "cat"))
        mdictLanguageMap.Add(msoLanguageIDCherokee, New KeyValuePair(Of String, String)("Cherokee.", "che"))
        ' These three regional Chinese entries, along with Simplified and Traditional Chinese
        ' further down, all map to "ch", five keys in all; the code does not say which script or
        ' region the text uses.
        mdictLanguageMap.Add(msoLanguageIDChineseHongKongSAR, New KeyValuePair(Of String, String)("Chinese as spoken in Hong Kong SAR.", "ch"))
        mdictLanguageMap.Add(msoLanguageIDChineseMacaoSAR, New KeyValuePair(Of String, String)("Chinese as spoken in Macao SAR.", "ch"))
        mdictLanguageMap.Add(msoLanguageIDChineseSingapore, New KeyValuePair(Of String, String)("Chinese as spoken in Singapore.", "ch"))
        mdictLanguageMap.Add(msoLanguageIDCroatian, New KeyValuePair(Of String, String)("Croatian.", "cr"))
        mdictLanguageMap.Add(msoLanguageIDCzech, New KeyValuePair(Of String, String)("Czech.", "cz"))
        mdictLanguageMap.Add(msoLanguageIDDanish, New KeyValuePair(Of String, String)("Danish.", "da"))
        mdictLanguageMap.Add(msoLanguageIDDivehi, New KeyValuePair(Of String, String)("Divehi.", "di"))
        mdictLanguageMap.Add(msoLanguageIDDutch, New KeyValuePair(Of String, String)("Dutch.", "du"))
        mdictLanguageMap.Add(msoLanguageIDEdo, New KeyValuePair(Of String, String)("Edo.", "ed"))
        ' This entry and the thirteen English lines after it all map to "en"; together with
        ' msoLanguageIDNone and msoLanguageIDNoProofing further down, that makes sixteen keys
        ' whose Value is "en".
        mdictLanguageMap.Add(msoLanguageIDEnglishAUS, New KeyValuePair(Of String, String)("English as spoken in Australia.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishBelize, New KeyValuePair(Of String, String)("English as spoken in Belize.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishCanadian, New KeyValuePair(Of String, String)("English as spoken in Canada.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishCaribbean, New KeyValuePair(Of String, String)("English as spoken in the Caribbean.", "en"))
        ' English as spoken in Indonesia stays "en", while msoLanguageIDIndonesian further down
        ' gets "in"; the enum key, not the country in the description, decides the code.
        mdictLanguageMap.Add(msoLanguageIDEnglishIndonesia, New KeyValuePair(Of String, String)("English as spoken in Indonesia.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishIreland, New KeyValuePair(Of String, String)("English as spoken in Ireland.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishJamaica, New KeyValuePair(Of String, String)("English as spoken in Jamaica.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishNewZealand, New KeyValuePair(Of String, String)("English as spoken in New Zealand.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishPhilippines, New KeyValuePair(Of String, String)("English as spoken in the Philippines.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishSouthAfrica, New KeyValuePair(Of String, String)("English as spoken in South Africa.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishTrinidadTobago, New KeyValuePair(Of String, String)("English as spoken in Trinidad and Tobago.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishUK, New KeyValuePair(Of String, String)("English as spoken in the United Kingdom.", "en"))
        ' No entry is flagged as a default here; the English fallback for text without a language
        ' comes from the None and NoProofing entries further down, not from this US entry.
        mdictLanguageMap.Add(msoLanguageIDEnglishUS, New KeyValuePair(Of String, String)("English as spoken in the United States.", "en"))
        mdictLanguageMap.Add(msoLanguageIDEnglishZimbabwe, New KeyValuePair(Of String, String)("English as spoken in Zimbabwe.", "en"))
        ' Estonian gets "es", while every Spanish entry uses "sp". These values are the table's
        ' own short forms, so a reader comparing them with another code scheme has to check each
        ' value individually.
        mdictLanguageMap.Add(msoLanguageIDEstonian, New KeyValuePair(Of String, String)("Estonian.", "es"))
        mdictLanguageMap.Add(msoLanguageIDFaeroese, New KeyValuePair(Of String, String)("Faeroese.", "fae"))
        mdictLanguageMap.Add(msoLanguageIDFarsi, New KeyValuePair(Of String, String)("Farsi.", "far"))
        mdictLanguageMap.Add(msoLanguageIDFilipino, New KeyValuePair(Of String, String)("Filipina.", "fil"))
        mdictLanguageMap.Add(msoLanguageIDFinnish, New KeyValuePair(Of String, String)("Finnish.", "fin"))
        ' This entry and the twelve regional French lines after it, plus Belgian French above and
        ' Swiss French near the end, give fifteen keys whose Value is "fr".
        mdictLanguageMap.Add(msoLanguageIDFrench, New KeyValuePair(Of String, String)("French.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchCameroon, New KeyValuePair(Of String, String)("French as spoken in Cameroon.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchCanadian, New KeyValuePair(Of String, String)("French as spoken in Canada.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchCotedIvoire, New KeyValuePair(Of String, String)("French as spoken in Cote d'Ivoire.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchHaiti, New KeyValuePair(Of String, String)("French as spoken in Haiti.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchLuxembourg, New KeyValuePair(Of String, String)("French as spoken in Luxembourg.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchMali, New KeyValuePair(Of String, String)("French as spoken in Mali.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchMonaco, New KeyValuePair(Of String, String)("French as spoken in Monaco.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchMorocco, New KeyValuePair(Of String, String)("French as spoken in Morocco.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchReunion, New KeyValuePair(Of String, String)("French as spoken in French Reunion Island.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchSenegal, New KeyValuePair(Of String, String)("French as spoken in Senegal.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchWestIndies, New KeyValuePair(Of String, String)("French as spoken in the West Indies.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDFrenchZaire, New KeyValuePair(Of String, String)("French as spoken in Zaire.", "fr"))
        ' Frisian takes "fri", which begins with the same letters as "fr"; a consumer that matched
        ' codes by prefix would lump it together with French, so codes must be compared as whole
        ' strings.
        mdictLanguageMap.Add(msoLanguageIDFrisianNetherlands, New KeyValuePair(Of String, String)("Frisian as spoken in the Netherlands.", "fri"))
        mdictLanguageMap.Add(msoLanguageIDFulfulde, New KeyValuePair(Of String, String)("Fulfulde.", "fu"))
        ' Both Gaelic regions share "gae", so Ireland and Scotland differ only in the description
        ' text.
        mdictLanguageMap.Add(msoLanguageIDGaelicIreland, New KeyValuePair(Of String, String)("Gaelic as spoken in Ireland.", "gae"))
        mdictLanguageMap.Add(msoLanguageIDGaelicScotland, New KeyValuePair(Of String, String)("Gaelic as spoken in Scotland.", "gae"))
        mdictLanguageMap.Add(msoLanguageIDGalician, New KeyValuePair(Of String, String)("Galician.", "gal"))
        mdictLanguageMap.Add(msoLanguageIDGeorgian, New KeyValuePair(Of String, String)("Georgian.", "geo"))
        ' German and its three regional lines share "ge", and Swiss German near the end also uses
        ' "ge", five keys in all. Georgian, just above, has "geo", which starts with the same two
        ' letters, so prefix matching would mix the two.
        mdictLanguageMap.Add(msoLanguageIDGerman, New KeyValuePair(Of String, String)("German.", "ge"))
        mdictLanguageMap.Add(msoLanguageIDGermanAustria, New KeyValuePair(Of String, String)("German as spoken in Austria.", "ge"))
        mdictLanguageMap.Add(msoLanguageIDGermanLiechtenstein, New KeyValuePair(Of String, String)("German as spoken in Liechtenstein.", "ge"))
        mdictLanguageMap.Add(msoLanguageIDGermanLuxembourg, New KeyValuePair(Of String, String)("German as spoken in Luxembourg.", "ge"))
        mdictLanguageMap.Add(msoLanguageIDGreek, New KeyValuePair(Of String, String)("Greek.", "gr"))
        mdictLanguageMap.Add(msoLanguageIDGuarani, New KeyValuePair(Of String, String)("Guarani.", "gua"))
        mdictLanguageMap.Add(msoLanguageIDGujarati, New KeyValuePair(Of String, String)("Gujarati.", "guj"))
        mdictLanguageMap.Add(msoLanguageIDHausa, New KeyValuePair(Of String, String)("Hausa.", "hau"))
        mdictLanguageMap.Add(msoLanguageIDHawaiian, New KeyValuePair(Of String, String)("Hawaiian.", "haw"))
        mdictLanguageMap.Add(msoLanguageIDHebrew, New KeyValuePair(Of String, String)("Hebrew.", "he"))
        mdictLanguageMap.Add(msoLanguageIDHindi, New KeyValuePair(Of String, String)("Hindi.", "hin"))
        mdictLanguageMap.Add(msoLanguageIDHungarian, New KeyValuePair(Of String, String)("Hungarian.", "hu"))
        mdictLanguageMap.Add(msoLanguageIDIbibio, New KeyValuePair(Of String, String)("Ibibio.", "ib"))
        mdictLanguageMap.Add(msoLanguageIDIcelandic, New KeyValuePair(Of String, String)("Icelandic.", "ic"))
        mdictLanguageMap.Add(msoLanguageIDIgbo, New KeyValuePair(Of String, String)("Igbo.", "ig"))
        ' Indonesian gets "in", which is also the start of Inuktitut's "inu" on the next line;
        ' exact comparison keeps them apart.
        mdictLanguageMap.Add(msoLanguageIDIndonesian, New KeyValuePair(Of String, String)("Indonesian.", "in"))
        mdictLanguageMap.Add(msoLanguageIDInuktitut, New KeyValuePair(Of String, String)("Inuktitut.", "inu"))
        mdictLanguageMap.Add(msoLanguageIDItalian, New KeyValuePair(Of String, String)("Italian.", "it"))
        mdictLanguageMap.Add(msoLanguageIDJapanese, New KeyValuePair(Of String, String)("Japanese.", "ja"))
        mdictLanguageMap.Add(msoLanguageIDKannada, New KeyValuePair(Of String, String)("Kannada.", "ka"))
        mdictLanguageMap.Add(msoLanguageIDKanuri, New KeyValuePair(Of String, String)("Kanuri.", "kan"))
        mdictLanguageMap.Add(msoLanguageIDKashmiri, New KeyValuePair(Of String, String)("Kashmiri.", "kas"))
        ' Kashmiri and its Devanagari-script form share "kas", while Kannada has "ka", Kanuri
        ' "kan" and Kazakh "kaz". These codes differ by a single letter, so they need exact
        ' comparison.
        mdictLanguageMap.Add(msoLanguageIDKashmiriDevanagari, New KeyValuePair(Of String, String)("Kashmiri in Devanagari script.", "kas"))
        mdictLanguageMap.Add(msoLanguageIDKazakh, New KeyValuePair(Of String, String)("Kazakh.", "kaz"))
        mdictLanguageMap.Add(msoLanguageIDKhmer, New KeyValuePair(Of String, String)("Khmer.", "kh"))
        mdictLanguageMap.Add(msoLanguageIDKirghiz, New KeyValuePair(Of String, String)("Kirghiz.", "ki"))
        mdictLanguageMap.Add(msoLanguageIDKonkani, New KeyValuePair(Of String, String)("Konkani.", "kon"))
        mdictLanguageMap.Add(msoLanguageIDKorean, New KeyValuePair(Of String, String)("Korean.", "ko"))
        mdictLanguageMap.Add(msoLanguageIDLao, New KeyValuePair(Of String, String)("Lao.", "lao"))
        ' Latin's "la" is the same Value as Azeri-Latin above. Latvian on the next line uses
        ' "lat", which is also the Value for Serbian/Latin and Uzbek (Latin) further down, so
        ' "lat" alone cannot tell those three apart.
        mdictLanguageMap.Add(msoLanguageIDLatin, New KeyValuePair(Of String, String)("Latin.", "la"))
        mdictLanguageMap.Add(msoLanguageIDLatvian, New KeyValuePair(Of String, String)("Latvian.", "lat"))
        mdictLanguageMap.Add(msoLanguageIDLithuanian, New KeyValuePair(Of String, String)("Lithuanian.", "li"))
        mdictLanguageMap.Add(msoLanguageIDMacedonian, New KeyValuePair(Of String, String)("Macedonian.", "mac"))
        mdictLanguageMap.Add(msoLanguageIDMalayalam, New KeyValuePair(Of String, String)("Malayalam.", "maly"))
        ' Malay as spoken in Brunei gets "mab", Malaysian "mal" and Maltese "malt", with
        ' Malayalam's "maly" just above. Each has its own code, but all four start with "ma", so
        ' matching must be exact.
        mdictLanguageMap.Add(msoLanguageIDMalayBruneiDarussalam, New KeyValuePair(Of String, String)("Malay as spoken in Brunei Darussalam.", "mab"))
        mdictLanguageMap.Add(msoLanguageIDMalaysian, New KeyValuePair(Of String, String)("Malaysian.", "mal"))
        mdictLanguageMap.Add(msoLanguageIDMaltese, New KeyValuePair(Of String, String)("Maltese.", "malt"))
        mdictLanguageMap.Add(msoLanguageIDManipuri, New KeyValuePair(Of String, String)("Manipuri.", "man"))
        mdictLanguageMap.Add(msoLanguageIDMaori, New KeyValuePair(Of String, String)("Maori.", "mao"))
        mdictLanguageMap.Add(msoLanguageIDMarathi, New KeyValuePair(Of String, String)("Marathi.", "mar"))
        ' This entry sorts under M because the enum member begins msoLanguageIDMexicanSpanish, yet
        ' it maps to "sp" like the Spanish block further down, making twenty keys with that Value.
        mdictLanguageMap.Add(msoLanguageIDMexicanSpanish, New KeyValuePair(Of String, String)("Spanish as spoken in Mexico.", "sp"))
        ' msoLanguageIDMixed gets its own code "mi" and is not sent to the English fallback, so
        ' mixed-language text is not reported as English.
        mdictLanguageMap.Add(msoLanguageIDMixed, New KeyValuePair(Of String, String)("Mixed languages.", "mi"))
        mdictLanguageMap.Add(msoLanguageIDMongolian, New KeyValuePair(Of String, String)("Mongolian.", "mo"))
        mdictLanguageMap.Add(msoLanguageIDNepali, New KeyValuePair(Of String, String)("Nepali.", "ne"))
        ' Both "no language" keys map to "en" with a description of their own, so a lookup for
        ' text with no language or no proofing tag returns English instead of missing from the
        ' map. Example: msoLanguageIDNone returns Key "No language specified." and Value "en".
        mdictLanguageMap.Add(msoLanguageIDNone, New KeyValuePair(Of String, String)("No language specified.", "en"))
        mdictLanguageMap.Add(msoLanguageIDNoProofing, New KeyValuePair(Of String, String)("No proofing requested.", "en"))
        ' The two Norwegian forms take separate codes, "bok" and "ny", and there is no shared
        ' Norwegian code for a caller to fall back on.
        mdictLanguageMap.Add(msoLanguageIDNorwegianBokmol, New KeyValuePair(Of String, String)("Bokmol as spoken in Norway.", "bok"))
        mdictLanguageMap.Add(msoLanguageIDNorwegianNynorsk, New KeyValuePair(Of String, String)("Nynorsk as spoken in Norway.", "ny"))
        mdictLanguageMap.Add(msoLanguageIDOriya, New KeyValuePair(Of String, String)("Oriya.", "or"))
        mdictLanguageMap.Add(msoLanguageIDOromo, New KeyValuePair(Of String, String)("Oromo.", "oro"))
        mdictLanguageMap.Add(msoLanguageIDPashto, New KeyValuePair(Of String, String)("Pashto.", "pa"))
        mdictLanguageMap.Add(msoLanguageIDPolish, New KeyValuePair(Of String, String)("Polish.", "pol"))
        mdictLanguageMap.Add(msoLanguageIDPortuguese, New KeyValuePair(Of String, String)("Portuguese.", "por"))
        mdictLanguageMap.Add(msoLanguageIDPunjabi, New KeyValuePair(Of String, String)("Punjabi.", "pu"))
        ' All three Quechua regions share "qu"; the region survives only in the description.
        mdictLanguageMap.Add(msoLanguageIDQuechuaBolivia, New KeyValuePair(Of String, String)("Quechua as spoken in Bolivia.", "qu"))
        mdictLanguageMap.Add(msoLanguageIDQuechuaEcuador, New KeyValuePair(Of String, String)("Quechua as spoken in Ecuador.", "qu"))
        mdictLanguageMap.Add(msoLanguageIDQuechuaPeru, New KeyValuePair(Of String, String)("Quechua as spoken in Peru.", "qu"))
        mdictLanguageMap.Add(msoLanguageIDRhaetoRomanic, New KeyValuePair(Of String, String)("Rhaeto-Romanic.", "rh"))
        mdictLanguageMap.Add(msoLanguageIDRomanian, New KeyValuePair(Of String, String)("Romanian.", "ro"))
        ' The Moldova variants keep their base codes: Romanian here stays "ro" and Russian two
        ' lines down stays "ru".
        mdictLanguageMap.Add(msoLanguageIDRomanianMoldova, New KeyValuePair(Of String, String)("Romanian as spoken in Moldova.", "ro"))
        mdictLanguageMap.Add(msoLanguageIDRussian, New KeyValuePair(Of String, String)("Russian.", "ru"))
        mdictLanguageMap.Add(msoLanguageIDRussianMoldova, New KeyValuePair(Of String, String)("Russian as spoken in Moldova.", "ru"))
        mdictLanguageMap.Add(msoLanguageIDSamiLappish, New KeyValuePair(Of String, String)("Sami/Lappish.", "sa"))
        mdictLanguageMap.Add(msoLanguageIDSanskrit, New KeyValuePair(Of String, String)("Sanskrit.", "san"))
        mdictLanguageMap.Add(msoLanguageIDSepedi, New KeyValuePair(Of String, String)("Sepedi.", "sep"))
        ' The Serbian scripts map to "cy" and "lat", the same two Values the Uzbek script variants
        ' use near the end. Azeri uses "cyr" and "la" instead, so script codes are not uniform
        ' across languages.
        mdictLanguageMap.Add(msoLanguageIDSerbianCyrillic, New KeyValuePair(Of String, String)("Serbian/Cyrillic.", "cy"))
        mdictLanguageMap.Add(msoLanguageIDSerbianLatin, New KeyValuePair(Of String, String)("Serbian/Latin.", "lat"))
        mdictLanguageMap.Add(msoLanguageIDSesotho, New KeyValuePair(Of String, String)("Sesotho.", "se"))
        ' Simplified Chinese sorts under S by its enum name but shares "ch" with the other Chinese
        ' entries.
        mdictLanguageMap.Add(msoLanguageIDSimplifiedChinese, New KeyValuePair(Of String, String)("Simplified Chinese.", "ch"))
        mdictLanguageMap.Add(msoLanguageIDSindhi, New KeyValuePair(Of String, String)("Sindhi.", "si"))
        mdictLanguageMap.Add(msoLanguageIDSindhiPakistan, New KeyValuePair(Of String, String)("Sindhi as spoken in Pakistan.", "si"))
        mdictLanguageMap.Add(msoLanguageIDSinhalese, New KeyValuePair(Of String, String)("Sinhalese.", "sin"))
        mdictLanguageMap.Add(msoLanguageIDSlovak, New KeyValuePair(Of String, String)("Slovak.", "sl"))
        mdictLanguageMap.Add(msoLanguageIDSlovenian, New KeyValuePair(Of String, String)("Slovenian.", "slo"))
        mdictLanguageMap.Add(msoLanguageIDSomali, New KeyValuePair(Of String, String)("Somali.", "so"))
        mdictLanguageMap.Add(msoLanguageIDSorbian, New KeyValuePair(Of String, String)("Sorbian.", "sor"))
        ' Plain Spanish and the eighteen lines after it all map to "sp", and with Mexican Spanish
        ' above, twenty keys share that Value; only the description tells a country apart.
        mdictLanguageMap.Add(msoLanguageIDSpanish, New KeyValuePair(Of String, String)("Spanish.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishArgentina, New KeyValuePair(Of String, String)("Spanish as spoken in Argentina.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishBolivia, New KeyValuePair(Of String, String)("Spanish as spoken in Bolivia.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishChile, New KeyValuePair(Of String, String)("Spanish as spoken in Chile.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishColombia, New KeyValuePair(Of String, String)("Spanish as spoken in Colombia.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishCostaRica, New KeyValuePair(Of String, String)("Spanish as spoken in Costa Rica.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishDominicanRepublic, New KeyValuePair(Of String, String)("Spanish as spoken in the Dominican Republic.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishEcuador, New KeyValuePair(Of String, String)("Spanish as spoken in Ecuador.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishElSalvador, New KeyValuePair(Of String, String)("Spanish as spoken in El Salvador.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishGuatemala, New KeyValuePair(Of String, String)("Spanish as spoken in Guatemala.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishHonduras, New KeyValuePair(Of String, String)("Spanish as spoken in Honduras.", "sp"))
        ' The Modern Sort entry is a variant by collation, not by country, yet it also maps to
        ' "sp", so the code cannot show which sort order applies.
        mdictLanguageMap.Add(msoLanguageIDSpanishModernSort, New KeyValuePair(Of String, String)("Spanish (Modern Sort).", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishNicaragua, New KeyValuePair(Of String, String)("Spanish as spoken in Nicaragua.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishPanama, New KeyValuePair(Of String, String)("Spanish as spoken in Panama.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishParaguay, New KeyValuePair(Of String, String)("Spanish as spoken in Paraguay.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishPeru, New KeyValuePair(Of String, String)("Spanish as spoken in Peru.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishPuertoRico, New KeyValuePair(Of String, String)("Spanish as spoken in Puerto Rico.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishUruguay, New KeyValuePair(Of String, String)("Spanish as spoken in Uruguay.", "sp"))
        mdictLanguageMap.Add(msoLanguageIDSpanishVenezuela, New KeyValuePair(Of String, String)("Spanish as spoken in Venezuela.", "sp"))
        ' Swahili, Swedish and Swedish as spoken in Finland all get "sw": three keys covering two
        ' different languages with one code, so only the Key text separates Swahili from Swedish.
        mdictLanguageMap.Add(msoLanguageIDSwahili, New KeyValuePair(Of String, String)("Swahili.", "sw"))
        mdictLanguageMap.Add(msoLanguageIDSwedish, New KeyValuePair(Of String, String)("Swedish.", "sw"))
        mdictLanguageMap.Add(msoLanguageIDSwedishFinland, New KeyValuePair(Of String, String)("Swedish as spoken in Finland.", "sw"))
        ' The Swiss variants sort here because their enum members begin msoLanguageIDSwiss, but
        ' they take the base-language codes "fr", "ge" and "it", the same as French, German and
        ' Italian.
        mdictLanguageMap.Add(msoLanguageIDSwissFrench, New KeyValuePair(Of String, String)("French as spoken in Switzerland.", "fr"))
        mdictLanguageMap.Add(msoLanguageIDSwissGerman, New KeyValuePair(Of String, String)("German as spoken in Switzerland.", "ge"))
        mdictLanguageMap.Add(msoLanguageIDSwissItalian, New KeyValuePair(Of String, String)("Italian as spoken in Switzerland.", "it"))
        mdictLanguageMap.Add(msoLanguageIDSyriac, New KeyValuePair(Of String, String)("Syriac.", "sy"))
        ' Tajik's "ta" begins a run of five codes starting with those letters: "ta", "taz", "tal",
        ' "tam" and "tat". Exact comparison is required to keep Tajik, both Tamazight forms, Tamil
        ' and Tatar distinct.
        mdictLanguageMap.Add(msoLanguageIDTajik, New KeyValuePair(Of String, String)("Tajik.", "ta"))
        mdictLanguageMap.Add(msoLanguageIDTamazight, New KeyValuePair(Of String, String)("Tamazight.", "taz"))
        mdictLanguageMap.Add(msoLanguageIDTamazightLatin, New KeyValuePair(Of String, String)("Tamazight (Latin).", "tal"))
        mdictLanguageMap.Add(msoLanguageIDTamil, New KeyValuePair(Of String, String)("Tamil.", "tam"))
        mdictLanguageMap.Add(msoLanguageIDTatar, New KeyValuePair(Of String, String)("Tatar.", "tat"))
        mdictLanguageMap.Add(msoLanguageIDTelugu, New KeyValuePair(Of String, String)("Telugu.", "te"))
        mdictLanguageMap.Add(msoLanguageIDThai, New KeyValuePair(Of String, String)("Thai.", "th"))
        mdictLanguageMap.Add(msoLanguageIDTibetan, New KeyValuePair(Of String, String)("Tibetan.", "ti"))
        ' Both Tigrigna entries share "tig", so Eritrea and Ethiopia differ only in the
        ' description.
        mdictLanguageMap.Add(msoLanguageIDTigrignaEritrea, New KeyValuePair(Of String, String)("Tigrigna as spoken in Eritrea.", "tig"))
        mdictLanguageMap.Add(msoLanguageIDTigrignaEthiopic, New KeyValuePair(Of String, String)("Tigrigna as spoken in Ethiopia.", "tig"))
        mdictLanguageMap.Add(msoLanguageIDTraditionalChinese, New KeyValuePair(Of String, String)("Traditional Chinese.", "ch"))
        mdictLanguageMap.Add(msoLanguageIDTsonga, New KeyValuePair(Of String, String)("Tsonga.", "ts"))
        mdictLanguageMap.Add(msoLanguageIDTswana, New KeyValuePair(Of String, String)("Tswana.", "tsw"))
        ' Turkish gets "tu" and Turkmen "tum", another pair where one code is a prefix of the
        ' other.
        mdictLanguageMap.Add(msoLanguageIDTurkish, New KeyValuePair(Of String, String)("Turkish.", "tu"))
        mdictLanguageMap.Add(msoLanguageIDTurkmen, New KeyValuePair(Of String, String)("Turkmen.", "tum"))
        mdictLanguageMap.Add(msoLanguageIDUkrainian, New KeyValuePair(Of String, String)("Ukrainian.", "uk"))
        mdictLanguageMap.Add(msoLanguageIDUrdu, New KeyValuePair(Of String, String)("Urdu.", "ur"))
        ' The Uzbek script variants reuse "cy" and "lat", the same Values as Serbian/Cyrillic and
        ' Serbian/Latin, so a code alone does not identify the language.
        mdictLanguageMap.Add(msoLanguageIDUzbekCyrillic, New KeyValuePair(Of String, String)("Uzbek (Cyrillic).", "cy"))
        mdictLanguageMap.Add(msoLanguageIDUzbekLatin, New KeyValuePair(Of String, String)("Uzbek (Latin).", "lat"))
        mdictLanguageMap.Add(msoLanguageIDVenda, New KeyValuePair(Of String, String)("Venda.", "ve"))
        mdictLanguageMap.Add(msoLanguageIDVietnamese, New KeyValuePair(Of String, String)("Vietnamese.", "vi"))
        mdictLanguageMap.Add(msoLanguageIDWelsh, New KeyValuePair(Of String, String)("Welsh.", "we"))
        mdictLanguageMap.Add(msoLanguageIDXhosa, New KeyValuePair(Of String, String)("Xhosa.", "xh"))
        mdictLanguageMap.Add(msoLanguageIDYi, New KeyValuePair(Of String, String)("Yi.", "yi"))
        mdictLanguageMap.Add(msoLanguageIDYiddish, New KeyValuePair(Of String, String)("Yiddish.", "yid"))
        mdictLanguageMap.Add(msoLanguageIDYoruba, New KeyValuePair(Of String, String)("Yoruba.", "yo"))
        ' This is the 210th and final Add, so once it completes the map holds every key listed in
        ' this sub. Unlike the other descriptions, "Zulu" is stored without a trailing period, so
        ' code that strips or expects that period has to allow for this entry.
        mdictLanguageMap.Add(msoLanguageIDZulu, New KeyValuePair(Of String, String)("Zulu", "zu"))
    End Sub

End Class
