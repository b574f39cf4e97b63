/*
 * Converts raw values from the vehicle-data API into values the sync uses: a bool into 1 or 0, a
 * "yyyy-MM-dd" string into a DateTime, and numeric or abbreviated codes into Swedish display
 * labels through switch expressions. The methods are static, share no state and can be called in
 * any order. Every lookup ends in a discard arm that returns an "Okänd …" label, so an unmapped
 * code, including a null string, produces text instead of an exception. Several nullable-int
 * lookups map null, and some also 0, to an empty string, which keeps "no value sent" apart from
 * "value sent but not recognised".
 */
using System;
using System.Globalization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi
{
    public static class ApiConverter
    {
        /// <summary>
        /// Value is true = 1, false = 0
        /// </summary>
        public static int BoolToInt(bool value)
        {
            if (value) return 1;
            return 0;
        }

        /// <summary>
        /// Only the exact pattern with four-digit year and two-digit month and day is accepted,
        /// read with the invariant culture so the machine's locale has no effect; the result has
        /// midnight as its time and DateTimeKind.Unspecified.
        /// </summary>
        public static DateTime StringToDateTime(string date)
        {
            // DateTimeStyles.None allows no surrounding whitespace, so a padded string, a
            // one-digit month such as "-3-" instead of "-03-", a trailing time part or a null
            // input all make TryParseExact return false instead of throwing.
            if (DateTime.TryParseExact(date, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var parsedDate))
            {
                return parsedDate;
            }
            // A failed parse returns DateTime.MinValue, so callers can only detect failure by
            // comparing the result with default.
            return default;
        }

        /// <summary>
        /// The abbreviation must match exactly, since a string constant pattern compares ordinally:
        /// "pb" or " PB" falls to the unknown label. The keys "SLÄP" and "TGSNÖ" also require the
        /// same Unicode form of Ä and Ö as in the source, because a decomposed letter is a
        /// different string.
        /// </summary>
        public static string Type(string abbreviation) 
            => abbreviation switch
            {
                "BUSS" => "Buss",
                "LB" => "Lastbil",
                "MC" => "Motorcykel",
                "MOPED" => "Moped",
                "MRED" => "Motorredskap",
                "PB" => "Personbil",
                "SLÄP" => "Släp",
                "TGHJUL" => "Terränghjuling",
                "TGSK" => "Terrängskoter",
                "TGSNÖ" => "Snöskoter",
                "TGV" => "Terrängvagn",
                "TR" => "Traktor",
                _ => "Okänd fordonsförkortning"
            };

        /// <summary>
        /// The parameter is a plain int, so no null arm is needed; 0, negatives and anything above
        /// 4 all return the unknown-status label.
        /// </summary>
        public static string VehicleStatus(int status)
            => status switch
            {
                1 => "Avställd",
                2 => "I trafik",
                3 => "Avregistrerad",
                4 => "Aldrig i trafik",
                _ => "Okänd fordonsstatus"
            };

        /// <summary>
        /// Unlike Fuel, Transmission and the other nullable lookups, null has no arm of its own
        /// here, so a missing value falls to the discard and returns the unknown-origin label
        /// rather than an empty string.
        /// </summary>
        public static string Origin(int? status)
            => status switch
            {
                1 => "Importerad från EU-land",
                2 => "Införd av registrerad importör",
                3 => "Tidigare militärregistrerad",
                4 => "Tidigare registrerad i Sverige",
                5 => "Egen tillverkning",
                6 => "Importerad från icke EU-land",
                7 => "Enligt typintyg",
                8 => "Liten yrkesmässig tillverkning",
                9 => "Övrigt",
                _ => "Okänt fordonsursprung"
            };

        /// <summary>
        /// Null and 0 both give an empty string, so an absent fuel and a zero code look the same.
        /// The keys are not contiguous: 5, 8 and 10 to 15 have no arm, so for example 5 returns
        /// "Okänd bränsletyp".
        /// </summary>
        public static string Fuel(int? status)
            => status switch
            {
                null => string.Empty,
                0 => string.Empty,
                1 => "Bensin",
                2 => "Diesel",
                3 => "El",
                4 => "Fotogen",
                6 => "Gengas",
                7 => "Etanol",
                9 => "Motorgas",
                16 => "Metangas",
                17 => "Vätgas",
                18 => "Annat",
                19 => "Biodiesel",
                20 => "CNG",
                21 => "LNG",
                _ => "Okänd bränsletyp"
            };

        /// <summary>
        /// Only null is mapped to empty; a 0 is treated as an unknown code and returns "Okänd
        /// växellådstyp", unlike Fuel where 0 also gives an empty string.
        /// </summary>
        public static string Transmission(int? status)
            => status switch
            {
                null => string.Empty,
                1 => "Manuell",
                2 => "Automat",
                3 => "Manuell med tillsats",
                4 => "Automat med tillsats",
                5 => "Variomatic",
                _ => "Okänd växellådstyp"
            };

        /// <summary>
        /// Keys run from 1 to 11; null gives an empty string, while 0 or 12 return the unknown
        /// label.
        /// </summary>
        public static string Pulley(int? status)
            => status switch
            {
                null => string.Empty,
                1 => "Kula",
                2 => "Krok",
                3 => "Bygel",
                4 => "Övrig",
                5 => "Vändskiva",
                6 => "Kulhandske",
                7 => "Ögla",
                8 => "Tapp",
                9 => "Jordbruksdrag",
                10 => "Kula (avtagbar)",
                11 => "Annan",
                _ => "Okänd dragstångstyp"
            };
            
        /// <summary>
        /// Here 0 is a real code ("Taxi"), so only null yields an empty string. The keys run from 0
        /// to 166, and anything outside that range, such as 167 or -1, returns "Okänd chassikod".
        /// Several labels differ only slightly in wording, so they should not be compared loosely.
        /// </summary>
        public static string ChassiCode(int? status)
            => status switch
            {
                null => string.Empty,
                0 => "Taxi",
                1 => "Rullstolsanpassat fordon",
                2 => "Tvåvånings låggolvsbuss",
                3 => "Cabriolet",
                4 => "Bärgningsfordon",
                5 => "Envånings låggolvsbuss",
                6 => "Motviktstruck",
                7 => "Stationsvagn kombivagn",
                8 => "Betongpump",
                9 => "Skördemaskin",
                10 => "Underrede isocontainer",
                11 => "Skåp verkstadsinredning",
                12 => "Bepansrat fordon",
                13 => "Täckt",
                14 => "Processor",
                15 => "Snöslunga",
                16 => "Tältvagn",
                17 => "Lastkombi",
                18 => "Tvåvånings låggolvsfordon",
                19 => "Ombyggd bil",
                20 => "Snabblås",
                21 => "Skåp kylaggregat",
                22 => "Tank övrigt",
                23 => "Chassi övrigt",
                24 => "Tank slam",
                25 => "Skåp kontorsinredning",
                26 => "Släpvagn transport exceptionell last",
                27 => "Ledad tvåvånings låggolvsbuss",
                28 => "Transport byggelement",
                29 => "Kombi",
                30 => "Envåningsfordon",
                31 => "Banke",
                32 => "Rullflaksväxlare löpvagn krokarm",
                33 => "Liftdumper",
                34 => "Campingbil",
                35 => "Flak stolpar",
                36 => "Dumper",
                37 => "Ledat tvåvåningsfordon",
                38 => "Skåp hyllor fack",
                39 => "Släpvagn fast dragstång",
                40 => "Skåp sjukvårdsinredning",
                41 => "Chassi tull",
                42 => "Busschassi",
                43 => "Person",
                44 => "Pickup",
                45 => "Anordning utbytbara karosserier",
                46 => "Personbefordran täckt skåp",
                47 => "Väghyvel",
                48 => "Containerunderrede flak",
                49 => "Sidlastare",
                50 => "Stege",
                51 => "Fordon fler ändamål",
                52 => "Skåp separat karosserienhet",
                53 => "Likvagnar",
                54 => "Likfordon",
                55 => "Rullflaksfästen",
                56 => "Envåningsfordon öppet tak",
                57 => "Ledad tvåvåningsbuss",
                58 => "Transport fordon",
                59 => "Flak fasta sidor",
                60 => "Tvåvåningsbuss",
                61 => "Kustbevakning",
                62 => "Polisbil",
                63 => "Ledat envåningsfordon",
                64 => "Mobilkran",
                65 => "Skåp",
                66 => "Tank kemiska vätskor",
                67 => "Öppet",
                68 => "Motorschaktvagn",
                69 => "Grävlastare",
                70 => "Personbefordran täckt flak",
                71 => "Tvåvåningsfordon öppet tak",
                72 => "Kombi taxi",
                73 => "Halvkombi",
                74 => "Brandfordon övrigt",
                75 => "Traktor",
                76 => "Transport djur",
                77 => "Transport fall",
                78 => "Anordning påhängsvagn",
                79 => "Ambulans",
                80 => "Tank asfalt",
                81 => "Containerunderrede",
                82 => "Tank gas",
                83 => "Transport arbetsmaskiner",
                84 => "Skåp butiksinredning",
                85 => "Ledat tvåvånings låggolvsfordon",
                86 => "Tank brandfarlig vätska",
                87 => "Flak",
                88 => "Ledad envånings låggolvsbuss",
                89 => "Flak bommar",
                90 => "Fällare",
                91 => "Markberedare",
                92 => "Terminaltraktor",
                93 => "Band",
                94 => "Kupé",
                95 => "Flak godslåda kapell",
                96 => "Likbil",
                97 => "Tank brandfarlig vätska klass1",
                98 => "Flak godslåda öppningsbar överdel",
                99 => "Chassi hytt eller chassi kåpa",
                100 => "Sopmaskin",
                101 => "Påhängsvagn",
                102 => "Växelflaksfästen centrallås",
                103 => "Dragfordon släpvagn",
                104 => "Ledat envånings låggolvsfordon",
                105 => "Hjulschaktare",
                106 => "Arbetsplattform",
                107 => "Tvåvåningsfordon",
                108 => "Lastbalja",
                109 => "Flak långgods",
                110 => "Personbefordran ledbuss",
                111 => "Tank brandfarlig vätska klass2b3",
                112 => "Chassi snabblås",
                113 => "Polisfordon",
                114 => "Mc sidovagn",
                115 => "Brandfordon",
                116 => "Växelflaksfästen containerlås",
                117 => "Skåp frysaggregat",
                118 => "Flak godslåda",
                119 => "Skotare",
                120 => "Transport båtar",
                121 => "Täckt lastutrymme gardinsidor",
                122 => "Hjulgrävmaskin",
                123 => "Skåp bostadsinredning",
                124 => "Flak lämmar kapell",
                125 => "Dollyaxel",
                126 => "Betongbehållare",
                127 => "Bostadsinredning",
                128 => "Dolly",
                129 => "Motorredskap",
                130 => "Mobilplattform",
                131 => "Lastbil",
                132 => "Skåp övrigt",
                133 => "Motorcykel",
                134 => "Tank mjölk",
                135 => "Täckt taklucka",
                136 => "Kombi taklucka",
                137 => "Envåningsbuss",
                138 => "Transport pulverf material",
                139 => "Traktor enaxlig",
                140 => "Hjul",
                141 => "Flak gallerlämmar",
                142 => "Specialgrupp",
                143 => "Lunnare",
                144 => "Ledad envåningsbuss",
                145 => "Minidumper",
                146 => "Flak lämmar",
                147 => "Mobilkran motorredskap klass1",
                148 => "Släpkärra",
                149 => "Tank vatten",
                150 => "Rullflaksväxlare krokarm",
                151 => "Släpvagn dragstång",
                152 => "Pansarfordon",
                153 => "Dragfordon påhängsvagn",
                154 => "Husvagn",
                155 => "Skördare",
                156 => "Chassi",
                157 => "Sedan",
                158 => "Växelflaksfästen två låssystem",
                159 => "Skåpbil",
                160 => "Personbefordran täckt",
                161 => "Lyfttruck övrigt",
                162 => "Hjullastare",
                163 => "Transport övrigt",
                164 => "Flak övrigt",
                165 => "Grensletruck",
                166 => "Envånings låggolvsfordon",
                _ => "Okänd chassikod"
            };

        /// <summary>
        /// Null and 0 give an empty string. Each label has the shape "code, description", so 4
        /// returns a text starting with "2005, "; a caller that needs only the short code would
        /// have to take the part before the first comma.
        /// </summary>
        public static string EcoClass(int? status)
            => status switch
            {
                null => string.Empty,
                0 => string.Empty,
                1 => "1E, Bilar som drivs med el (t.o.m. 2001)",
                2 => "1H, Bilar som drivs med el och förbränningsmotor, s.k. hybrid (t.o.m. 2001)",
                3 => "2000, Äldre bilar samt ett fåtal bilar i slutserier",
                4 => "2005, Bilar som uppfyller de krav obligatoriska i EU sen 2006",
                5 => "2005PM, Bilar med dieselmotor som klarar kraven i MK 2005 och har partikelfilter",
                6 => "2008, Bilar som uppfyller beslutade kommande krav",
                7 => "EEV, Bilar som uppfyller krav för särskilt miljövänliga fordon – frivillig",
                8 => "EL, Bilar som drivs med el (fr.o.m. 2002)",
                9 => "HYBRID, Bilar som drivs med el och förbränningsmotor (fr.o.m. 2002)",
                10 => "MK1, Äldre miljöklassning",
                11 => "MK2, Äldre miljöklassning",
                12 => "MK3, Äldre miljöklassning",
                _ => "Okänd ekoklass"
            };

        /// <summary>
        /// Null and 0 give an empty string; 1 to 7 map to emission labels, and for example 8
        /// returns "Okänd utsläppsklass".
        /// </summary>
        public static string EmissionClass(int? status)
            => status switch
            {
                null => string.Empty,
                0 => string.Empty,
                1 => "Euro4",
                2 => "Euro5",
                3 => "Euro6",
                4 => "El",
                5 => "Elhybrid",
                6 => "Laddhybrid",
                7 => "EEV",
                _ => "Okänd utsläppsklass"
            };

        /// <summary>
        /// Several codes share one label: M2 and M3 both give "Buss", and T1 to T4 all give
        /// "Traktor, hjul". The mapping therefore cannot be reversed to recover the original code.
        /// Matching is exact and case-sensitive, so "m1" returns the unknown-category label.
        /// </summary>
        public static string Category(string abbreviation)
            => abbreviation switch
            {
                "M1" => "Personbil",
                "M1G" => "Personbil, terränggående",
                "M2" => "Buss",
                "M3" => "Buss",
                "M2G" => "Buss, terränggående",
                "M3G" => "Buss, terränggående",
                "N1" => "Lastbil",
                "N2" => "Lastbil",
                "N3" => "Lastbil",
                "N1G" => "Lastbil, terränggående",
                "N2G" => "Lastbil, terränggående",
                "N3G" => "Lastbil, terränggående",
                "O1" => "Släp",
                "O2" => "Släp",
                "O3" => "Släp",
                "O4" => "Släp",
                "T1" => "Traktor, hjul",
                "T2" => "Traktor, hjul",
                "T3" => "Traktor, hjul",
                "T4" => "Traktor, hjul",
                "C1" => "Traktor, band",
                "C2" => "Traktor, band",
                "C3" => "Traktor, band",
                "C4" => "Traktor, band",
                "L1E" => "2-hjulig moped",
                "L2E" => "3-hjulig moped",
                "L3E" => "2-hjulig MC",
                "L4E" => "2-hjulig MC med sidovagn",
                "L5E" => "3-hjulig MC",
                "L6E" => "Lätt 4-hjuling",
                "L7E" => "Tung 4-hjuling",
                _ => "Okänd fordonskategori"
            };

        /// <summary>
        /// Expects lowercase three-letter Swedish abbreviations such as "maj" and "okt"; "Jan",
        /// "may" or a full month name all return "Okänd månad".
        /// </summary>
        public static string Month(string abbreviation)
            => abbreviation switch
            {
                "jan" => "Januari",
                "feb" => "Februari",
                "mar" => "Mars",
                "apr" => "April",
                "maj" => "Maj",
                "jun" => "Juni",
                "jul" => "Juli",
                "aug" => "Augusti",
                "sep" => "September",
                "okt" => "Oktober",
                "nov" => "November",
                "dec" => "December",
                _ => "Okänd månad"
            };
    }
}
