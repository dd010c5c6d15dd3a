/*
 * Holds fixed access-control authentication profiles as static data, in two parallel sets built
 * from two generated service type families, PACSAxisService and PACSServiceLegacy, plus eight
 * holiday group token strings. Each profile pairs a Name, token and Description with the single
 * schedule "standard_always" and an ordered IdFactor array naming the credential data it checks.
 * ISPROFILES and ISPROFILESLEGACY gather the sixteen profiles of each set in the same order, so
 * the entry at a given index in one list is the twin of the entry at that index in the other.
 * Nothing here is computed; every value is set once by static field initializers, which C# runs in
 * textual order.
 */
using System.Collections.Generic;
using System.Web;

namespace AxisInterface
{
    /// <summary>
    /// Profile fields are plain static fields, so the two lists keep the objects they captured when
    /// they were initialized, even if a field is later assigned a new object; code that swaps a
    /// profile has to update the matching list as well.
    /// </summary>
    static class AxisConstants
    {
        

        /// <summary>
        /// Single-factor profile on the "Card" data name, which the raw profiles use in place of
        /// "CardNr"; the explicit sizes [1] on both arrays must match their element counts or the
        /// initializer does not compile.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_ONLY = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card Raw Only",
            Name = "CardRawOnly",
            token = "ISCardRawOnly",
            Schedule = new string[1]{
            "standard_always"
            },
            IdFactor = new PACSAxisService.IdFactor[1]
            {
                    new PACSAxisService.IdFactor
                        {
                            // IdDataEqual with an empty OperatorValue is the pattern every factor
                            // in this file follows except the REX factor, which compares against a
                            // fixed OperatorValue instead.
                            IdDataName = "Card",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Two factors, VIP then CardNr; the legacy twin CARD_ONLY_VIP_LEGACY has the same Name,
        /// token and Description but lists CardNr first and VIP last.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY_VIP = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card + VIP",
            Name = "CardAndVIP",
            token = "ISCardAndVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // Apart from this VIP factor, the factor list is the same as
                            // CARD_ONLY's single CardNr factor.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };


        /// <summary>
        /// Three-factor variant of CardAndVIP that adds FacilityCode; it reuses the Description
        /// "Card + VIP" of CARD_ONLY_VIP, so only Name and token tell the two apart in text.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY_VIP2 = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card + VIP",
            Name = "CardAndVIP2",
            token = "ISCardAndVIP2",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // Order here is VIP, FacilityCode, CardNr: every modern profile keeps
                            // its factors in the order VIP, FacilityCode, Card or CardNr, PIN,
                            // skipping whichever it does not carry.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };


        /// <summary>
        /// Base card profile with CardNr as its only factor; that factor reappears in CARD_ONLY2,
        /// CARD_AND_PIN and the VIP variants, each of which adds further factors.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card Only",
            Name = "CardOnly",
            token = "ISCardOnly",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // CardNr rather than Card: the non-raw profiles use this data name,
                            // the CARD_RAW_* profiles use Card.
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Shares the Description "Card Only" with CARD_ONLY but carries FacilityCode as well as
        /// CardNr, so its factor array has two entries; Name and token are the distinguishing text
        /// fields.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_ONLY2 = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card Only",
            Name = "CardOnly2",
            token = "ISCardOnly2",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // FacilityCode comes before CardNr here; CARD_ONLY2_LEGACY holds the
                            // same two factors in the reverse order.
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Raw card plus PIN, two factors. Its Description "Card and PIN" is also used by
        /// CARD_AND_PIN, CARD_AND_PIN2 and CARD_RAW_AND_PIN_AND_VIP, so Description is not unique
        /// across ISPROFILES.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_AND_PIN = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardRawAndPin",
            token = "ISCardRawPlusPin",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // The comma after the last IdFactor initializer is a trailing comma
                            // that C# accepts; it adds no element, and the array still has two
                            // entries.
                            IdDataName = "Card",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },}
                };

        /// <summary>
        /// Raw card, PIN and VIP, three factors. Its Description repeats "Card and PIN" without
        /// naming VIP, so only Name "CardRawAndPinVIP" and the token separate it from
        /// CARD_RAW_AND_PIN in readable text.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_AND_PIN_AND_VIP = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardRawAndPinVIP",
            token = "ISCardRawPlusPinVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // VIP first, then Card, then PIN, following the modern ordering; the
                            // legacy twin moves VIP to the end.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "Card",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Raw card plus VIP without PIN. It is declared after the raw PIN profiles but sits second
        /// in ISPROFILES, directly after CARD_RAW_ONLY; code iterating the list sees list order,
        /// not declaration order.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_RAW_AND_VIP = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card RAW + VIP",
            Name = "CardRawAndVIP",
            token = "ISCardRawAndVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // Two factors, VIP then Card; the trailing comma before the closing
                            // brace adds no element.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "Card",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        }
                };

        /// <summary>
        /// CardNr and PIN; the non-raw counterpart of CARD_RAW_AND_PIN, differing only in the card
        /// data name and in Name and token.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardAndPin",
            token = "ISCardPlusPin",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // Without VIP or FacilityCode the modern and legacy orders coincide,
                            // so this matches CARD_AND_PIN_LEGACY factor for factor.
                            IdDataName = "CardNr",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Adds FacilityCode to CardAndPin for three factors, the same extension CARD_ONLY2 makes
        /// to CARD_ONLY.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN2 = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardAndPin2",
            token = "ISCardPlusPin2",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // FacilityCode, CardNr, PIN here; the legacy twin lists CardNr, PIN,
                            // FacilityCode, so FacilityCode moves from index 0 to index 2.
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "CardNr",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// CardNr and PIN plus VIP, three factors; unlike CARD_RAW_AND_PIN_AND_VIP, its Description
        /// mentions VIP.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN_AND_VIP = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card and PIN + VIP",
            Name = "CardAndPinVIP",
            token = "ISCardPlusPinVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // VIP, CardNr, PIN; CARD_AND_PIN_AND_VIP_LEGACY keeps CardNr and PIN
                            // first and puts VIP last.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "CardNr",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// The largest modern profile, with four factors: VIP, FacilityCode, CardNr and PIN. Its
        /// Name is "CardAndPin2VIP" while its Description ends in "VIP2", so the "2" sits in
        /// different places in the two fields.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile CARD_AND_PIN2_AND_VIP = new PACSAxisService.AuthenticationProfile
        {
            Description = "Card and PIN + VIP2",
            Name = "CardAndPin2VIP",
            token = "ISCardPlusPin2VIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                    new PACSAxisService.IdFactor
                        {
                            // Worked order for the four factors: VIP at index 0, FacilityCode at
                            // 1, CardNr at 2, PIN at 3; the legacy twin holds CardNr at 0, PIN at
                            // 1, FacilityCode at 2, VIP at 3.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "CardNr",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// PIN with no card factor. Its Name "PIN Only" contains a space and is shared with
        /// PIN_ONLY_VIP; every other Name is a single word.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile PIN_ONLY = new PACSAxisService.AuthenticationProfile
        {
            Description = "PIN Only",
            Name = "PIN Only",
            token = "ISPINOnly",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // Single factor, identical in the modern and legacy sets.
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };


        /// <summary>
        /// Name is "PIN Only", the same as PIN_ONLY, so Name alone does not tell these two apart;
        /// token "ISPINVIP" and the extra VIP factor do. Tokens differ across all sixteen profiles
        /// of each set.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile PIN_ONLY_VIP = new PACSAxisService.AuthenticationProfile
        {
            Description = "PIN + VIP",
            Name = "PIN Only",
            token = "ISPINVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // This VIP factor has no comma after OperatorValue, unlike the others;
                            // both forms compile to the same object.
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = ""
                        },
                        new PACSAxisService.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// The only profile with no card, PIN or facility code factor; it checks a single REX
        /// factor against a fixed value.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile REX = new PACSAxisService.AuthenticationProfile
        {
            Description = "REX",
            Name = "REX",
            token = "ISREX",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // The only modern factor with a non-empty OperatorValue and the
                            // OperatorValueEqual operator; REX_LEGACY carries the same pair, so
                            // changing "Active" or the operator here leaves the two sets out of
                            // step unless both are edited.
                            IdDataName = "REX",
                            IdMatchOperatorName="OperatorValueEqual",
                            OperatorValue = "Active",
                        }}
                };


        /// <summary>
        /// FacilityCode alone, with no card number; it is last in ISPROFILES, and the same data
        /// name also appears inside the "2" card profiles.
        /// </summary>
        internal static PACSAxisService.AuthenticationProfile FACILITY_CODE = new PACSAxisService.AuthenticationProfile
        {
            Description = "Facility Code Only",
            Name = "FacilityCode",
            token = "ISFACILITY",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSAxisService.IdFactor[]
            {
                        new PACSAxisService.IdFactor
                        {
                            // Single IdDataEqual factor, identical in order and content to
                            // FACILITY_CODE_LEGACY.
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Collects all sixteen modern profiles. It must stay declared below the fields it lists:
        /// static initializers run top to bottom, so a field declared after this one would still be
        /// null when the list is built and the list would hold null. Order runs raw card group,
        /// card group, PIN group, then REX and facility code, the same order ISPROFILESLEGACY uses.
        /// </summary>
        internal static List<PACSAxisService.AuthenticationProfile> ISPROFILES = new List<PACSAxisService.AuthenticationProfile>
        {
                CARD_RAW_ONLY,
                CARD_RAW_AND_VIP,
                CARD_RAW_AND_PIN,
                CARD_RAW_AND_PIN_AND_VIP,
                CARD_ONLY,
                CARD_ONLY2,
                CARD_ONLY_VIP,
                CARD_ONLY_VIP2,
                CARD_AND_PIN,
                CARD_AND_PIN2,
                CARD_AND_PIN_AND_VIP,
                CARD_AND_PIN2_AND_VIP,
                PIN_ONLY,
                PIN_ONLY_VIP,
                REX,
                FACILITY_CODE,
        };

        /* Legacy */

        internal static PACSServiceLegacy.AuthenticationProfile CARD_RAW_ONLY_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card Raw Only",
            Name = "CardRawOnly",
            token = "ISCardRawOnly",
            Schedule = new string[1]{
            "standard_always"
            },
            IdFactor = new PACSServiceLegacy.IdFactor[1]
            {
                    new PACSServiceLegacy.IdFactor
                        {
                            // The legacy set rebuilds the same profiles from the PACSServiceLegacy
                            // types, declared in a separate namespace, so each list is typed to
                            // its own family and the two sets are maintained side by side.
                            IdDataName = "Card",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Legacy twin of CARD_ONLY_VIP: same Name, token and Description, but the factors run
        /// CardNr then VIP.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_ONLY_VIP_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card + VIP",
            Name = "CardAndVIP",
            token = "ISCardAndVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Legacy order puts card data first and VIP last, the reverse of the
                            // modern order for this pair.
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        }}
                };


        /// <summary>
        /// Three factors like CARD_ONLY_VIP2, reordered to CardNr, FacilityCode, VIP.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_ONLY_VIP2_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card + VIP",
            Name = "CardAndVIP2",
            token = "ISCardAndVIP2",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Worked comparison: the modern twin has VIP at index 0 and CardNr at
                            // index 2; here CardNr is at 0 and VIP at 2, while FacilityCode stays
                            // at index 1 in both.
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        }}
                };


        /// <summary>
        /// Matches CARD_ONLY in every field; only the generated type family differs.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_ONLY_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card Only",
            Name = "CardOnly",
            token = "ISCardOnly",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Single CardNr factor, so there is no ordering difference from the
                            // modern set.
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// CardNr then FacilityCode, the reverse of CARD_ONLY2's FacilityCode then CardNr.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_ONLY2_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card Only",
            Name = "CardOnly2",
            token = "ISCardOnly2",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Legacy profiles that carry FacilityCode place it after CardNr and
                            // PIN where present, and before VIP.
                            IdDataName = "CardNr",
                            IdMatchOperatorName = "IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Same Card then PIN order as CARD_RAW_AND_PIN; the raw profiles use Card instead of
        /// CardNr in both sets.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_RAW_AND_PIN_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardRawAndPin",
            token = "ISCardRawPlusPin",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Trailing comma after the PIN factor, as in the modern twin; the
                            // array still has two elements.
                            IdDataName = "Card",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },}
                };

        /// <summary>
        /// Three factors: Card, PIN, VIP. Like its modern twin, its Description reads "Card and
        /// PIN" without VIP.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_RAW_AND_PIN_AND_VIP_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardRawAndPinVIP",
            token = "ISCardRawPlusPinVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Card is at index 0 here but at index 1 in CARD_RAW_AND_PIN_AND_VIP,
                            // where VIP takes index 0.
                            IdDataName = "Card",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Raw card plus VIP; second entry of ISPROFILESLEGACY, matching CARD_RAW_AND_VIP's
        /// position in ISPROFILES.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_RAW_AND_VIP_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card RAW + VIP",
            Name = "CardRawAndVIP",
            token = "ISCardRawAndVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Card then VIP; the trailing comma before the closing brace adds no
                            // element.
                            IdDataName = "Card",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        }
                };

        /// <summary>
        /// Identical in content and factor order to CARD_AND_PIN.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_AND_PIN_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardAndPin",
            token = "ISCardPlusPin",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // CardNr then PIN: the base pair that CARD_AND_PIN2_LEGACY and the
                            // legacy VIP variants keep at the front, appending their extra factors
                            // after it.
                            IdDataName = "CardNr",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// CardNr, PIN, FacilityCode; the same three factors as CARD_AND_PIN2 in a different order.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_AND_PIN2_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card and PIN",
            Name = "CardAndPin2",
            token = "ISCardPlusPin2",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // FacilityCode is appended after the CardNr and PIN pair rather than
                            // placed first as in the modern twin.
                            IdDataName = "CardNr",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// CardNr, PIN, then VIP; its Description "Card and PIN + VIP" matches the modern twin.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_AND_PIN_AND_VIP_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card and PIN + VIP",
            Name = "CardAndPinVIP",
            token = "ISCardPlusPinVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // The CardNr and PIN pair comes first, unchanged from
                            // CARD_AND_PIN_LEGACY, with VIP appended.
                            IdDataName = "CardNr",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Four-factor profile, the largest in the legacy set.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile CARD_AND_PIN2_AND_VIP_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Card and PIN + VIP2",
            Name = "CardAndPin2VIP",
            token = "ISCardPlusPin2VIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Order CardNr, PIN, FacilityCode, VIP: each longer legacy profile
                            // keeps a shorter one's factors as a prefix, so this array begins with
                            // CARD_AND_PIN2_LEGACY's three factors.
                            IdDataName = "CardNr",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Same single PIN factor and the same spaced Name "PIN Only" as PIN_ONLY.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile PIN_ONLY_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "PIN Only",
            Name = "PIN Only",
            token = "ISPINOnly",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // One factor, so this matches the modern version in content.
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };


        /// <summary>
        /// Name duplicates PIN_ONLY_LEGACY's "PIN Only"; token ISPINVIP and the VIP factor set it
        /// apart.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile PIN_ONLY_VIP_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "PIN + VIP",
            Name = "PIN Only",
            token = "ISPINVIP",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // PIN then VIP here, VIP then PIN in PIN_ONLY_VIP.
                            IdDataName = "PIN",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        },
                        new PACSServiceLegacy.IdFactor
                        {
                            IdDataName = "VIP",
                            IdMatchOperatorName ="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// Same REX factor as the modern REX, with the OperatorValueEqual operator and the value
        /// "Active".
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile REX_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "REX",
            Name = "REX",
            token = "ISREX",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // The only legacy factor with a non-empty OperatorValue.
                            IdDataName = "REX",
                            IdMatchOperatorName="OperatorValueEqual",
                            OperatorValue = "Active",
                        }}
                };


        /// <summary>
        /// FacilityCode alone; last profile in ISPROFILESLEGACY.
        /// </summary>
        internal static PACSServiceLegacy.AuthenticationProfile FACILITY_CODE_LEGACY = new PACSServiceLegacy.AuthenticationProfile
        {
            Description = "Facility Code Only",
            Name = "FacilityCode",
            token = "ISFACILITY",
            Schedule = new string[]
            {
                    "standard_always"
                },
            IdFactor = new PACSServiceLegacy.IdFactor[]
            {
                        new PACSServiceLegacy.IdFactor
                        {
                            // Single factor, the same as in FACILITY_CODE.
                            IdDataName = "FacilityCode",
                            IdMatchOperatorName="IdDataEqual",
                            OperatorValue = "",
                        }}
                };

        /// <summary>
        /// All sixteen legacy profiles in the same order as ISPROFILES, so index i in one list is
        /// the twin of index i in the other; for example, index 1 is CARD_RAW_AND_VIP in one and
        /// CARD_RAW_AND_VIP_LEGACY in the other. Like ISPROFILES it must stay below the fields it
        /// lists. HOLIDAY_GROUP_TOKENS, declared after it, holds eight strings, Holiday_Group_1 to
        /// Holiday_Group_8, at indexes 0 to 7.
        /// </summary>
        internal static List<PACSServiceLegacy.AuthenticationProfile> ISPROFILESLEGACY = new List<PACSServiceLegacy.AuthenticationProfile>
        {
                CARD_RAW_ONLY_LEGACY,
                CARD_RAW_AND_VIP_LEGACY,
                CARD_RAW_AND_PIN_LEGACY,
                CARD_RAW_AND_PIN_AND_VIP_LEGACY,
                CARD_ONLY_LEGACY,
                CARD_ONLY2_LEGACY,
                CARD_ONLY_VIP_LEGACY,
                CARD_ONLY_VIP2_LEGACY,
                CARD_AND_PIN_LEGACY,
                CARD_AND_PIN2_LEGACY,
                CARD_AND_PIN_AND_VIP_LEGACY,
                CARD_AND_PIN2_AND_VIP_LEGACY,
                PIN_ONLY_LEGACY,
                PIN_ONLY_VIP_LEGACY,
                REX_LEGACY,
                FACILITY_CODE_LEGACY,
        };


        // Token mapping for holiday schedules
        internal static readonly string[] HOLIDAY_GROUP_TOKENS = {
                                                                "Holiday_Group_1", "Holiday_Group_2", "Holiday_Group_3",
                                                                "Holiday_Group_4", "Holiday_Group_5", "Holiday_Group_6",
                                                                "Holiday_Group_7", "Holiday_Group_8"
                                                            };
    }
}
