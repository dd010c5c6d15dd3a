/*
 * Holds fixed lookup tables that turn a zero-based position into a Z9.Spcore.Proto.DevAddr value.
 * The tables are grouped by hardware model, with one array each for inputs and outputs and, for
 * most models, one for readers. The class has no methods and no other state, and the arrays are
 * built by static initializers before their first use. Array order is the mapping itself, and
 * several tables depart from plain numeric order, so reordering an initializer changes which
 * address a given position resolves to. A readonly field fixes only its reference, so array
 * elements can still be overwritten by code in the assembly.
 */
namespace DalleMex.Z9SDK
{
    internal static class Z9HardwareMaps
    {
        /// <summary>
        /// The IC2 inputs run from Input1 to Input8 in order, so position n gives Ic2Input(n+1),
        /// across eight entries.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_IC2 = { Z9.Spcore.Proto.DevAddr.Ic2Input1, Z9.Spcore.Proto.DevAddr.Ic2Input2, Z9.Spcore.Proto.DevAddr.Ic2Input3, Z9.Spcore.Proto.DevAddr.Ic2Input4, Z9.Spcore.Proto.DevAddr.Ic2Input5, Z9.Spcore.Proto.DevAddr.Ic2Input6, Z9.Spcore.Proto.DevAddr.Ic2Input7, Z9.Spcore.Proto.DevAddr.Ic2Input8 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_IC2 = { Z9.Spcore.Proto.DevAddr.Ic2Output1, Z9.Spcore.Proto.DevAddr.Ic2Output2, Z9.Spcore.Proto.DevAddr.Ic2Output3, Z9.Spcore.Proto.DevAddr.Ic2Output4 };
        /// <summary>
        /// Reader entries alternate keypad then card for each reader: positions 0 and 1 are Keypad1
        /// and Card1, and positions 2 and 3 are Keypad2 and Card2. Reader r, counted from 1,
        /// therefore sits at positions 2r-2 and 2r-1. The same keypad/card pairing holds in the
        /// IC4, RI2M and RI4 reader tables.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_IC2 = { Z9.Spcore.Proto.DevAddr.Ic2Keypad1, Z9.Spcore.Proto.DevAddr.Ic2Card1, Z9.Spcore.Proto.DevAddr.Ic2Keypad2, Z9.Spcore.Proto.DevAddr.Ic2Card2 };

        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_IC4 = { Z9.Spcore.Proto.DevAddr.Ic4Input1, Z9.Spcore.Proto.DevAddr.Ic4Input2, Z9.Spcore.Proto.DevAddr.Ic4Input3, Z9.Spcore.Proto.DevAddr.Ic4Input4, Z9.Spcore.Proto.DevAddr.Ic4Input5, Z9.Spcore.Proto.DevAddr.Ic4Input6, Z9.Spcore.Proto.DevAddr.Ic4Input7, Z9.Spcore.Proto.DevAddr.Ic4Input8, Z9.Spcore.Proto.DevAddr.Ic4Input9, Z9.Spcore.Proto.DevAddr.Ic4Input10, Z9.Spcore.Proto.DevAddr.Ic4Input11, Z9.Spcore.Proto.DevAddr.Ic4Input12, Z9.Spcore.Proto.DevAddr.Ic4Input13, Z9.Spcore.Proto.DevAddr.Ic4Input14, Z9.Spcore.Proto.DevAddr.Ic4Input15, Z9.Spcore.Proto.DevAddr.Ic4Input16 };
        /// <summary>
        /// These outputs are not in numeric order. The odd-numbered outputs fill positions 0 to 3
        /// and the even-numbered ones fill positions 4 to 7. For example, position 1 gives
        /// Ic4Output3 and position 4 gives Ic4Output2.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_IC4 = { Z9.Spcore.Proto.DevAddr.Ic4Output1, Z9.Spcore.Proto.DevAddr.Ic4Output3, Z9.Spcore.Proto.DevAddr.Ic4Output5, Z9.Spcore.Proto.DevAddr.Ic4Output7, Z9.Spcore.Proto.DevAddr.Ic4Output2, Z9.Spcore.Proto.DevAddr.Ic4Output4, Z9.Spcore.Proto.DevAddr.Ic4Output6, Z9.Spcore.Proto.DevAddr.Ic4Output8 };
        /// <summary>
        /// This table uses the same pairing as the IC2 reader table, extended to four readers and
        /// eight entries, so reader 3 is at position 4 (Ic4Keypad3) and position 5 (Ic4Card3). This
        /// field is not readonly, so the array reference itself can be replaced. READER_MAP_RI2M
        /// and READER_MAP_RI4 are declared the same way.
        /// </summary>
        internal static Z9.Spcore.Proto.DevAddr[] READER_MAP_IC4 = { Z9.Spcore.Proto.DevAddr.Ic4Keypad1, Z9.Spcore.Proto.DevAddr.Ic4Card1, Z9.Spcore.Proto.DevAddr.Ic4Keypad2, Z9.Spcore.Proto.DevAddr.Ic4Card2, Z9.Spcore.Proto.DevAddr.Ic4Keypad3, Z9.Spcore.Proto.DevAddr.Ic4Card3, Z9.Spcore.Proto.DevAddr.Ic4Keypad4, Z9.Spcore.Proto.DevAddr.Ic4Card4 };
    
        /// <summary>
        /// The RI2M tables keep numeric order, with six inputs and four outputs.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_RI2M = { Z9.Spcore.Proto.DevAddr.Ri2MInput1, Z9.Spcore.Proto.DevAddr.Ri2MInput2, Z9.Spcore.Proto.DevAddr.Ri2MInput3, Z9.Spcore.Proto.DevAddr.Ri2MInput4, Z9.Spcore.Proto.DevAddr.Ri2MInput5, Z9.Spcore.Proto.DevAddr.Ri2MInput6 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_RI2M = { Z9.Spcore.Proto.DevAddr.Ri2MOutput1, Z9.Spcore.Proto.DevAddr.Ri2MOutput2, Z9.Spcore.Proto.DevAddr.Ri2MOutput3, Z9.Spcore.Proto.DevAddr.Ri2MOutput4 };
        /// <summary>
        /// This table holds only one keypad/card pair, so indexing at position 2 or higher throws
        /// IndexOutOfRangeException.
        /// </summary>
        internal static Z9.Spcore.Proto.DevAddr[] READER_MAP_RI2M = { Z9.Spcore.Proto.DevAddr.Ri2MKeypad1, Z9.Spcore.Proto.DevAddr.Ri2MCard1 };

        /// <summary>
        /// The RI4 tables stay in numeric order: twelve inputs, six outputs, and two keypad/card
        /// reader pairs.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_RI4 = { Z9.Spcore.Proto.DevAddr.Ri4Input1, Z9.Spcore.Proto.DevAddr.Ri4Input2, Z9.Spcore.Proto.DevAddr.Ri4Input3, Z9.Spcore.Proto.DevAddr.Ri4Input4, Z9.Spcore.Proto.DevAddr.Ri4Input5, Z9.Spcore.Proto.DevAddr.Ri4Input6, Z9.Spcore.Proto.DevAddr.Ri4Input7, Z9.Spcore.Proto.DevAddr.Ri4Input8, Z9.Spcore.Proto.DevAddr.Ri4Input9, Z9.Spcore.Proto.DevAddr.Ri4Input10, Z9.Spcore.Proto.DevAddr.Ri4Input11, Z9.Spcore.Proto.DevAddr.Ri4Input12 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_RI4 = { Z9.Spcore.Proto.DevAddr.Ri4Output1, Z9.Spcore.Proto.DevAddr.Ri4Output2, Z9.Spcore.Proto.DevAddr.Ri4Output3, Z9.Spcore.Proto.DevAddr.Ri4Output4, Z9.Spcore.Proto.DevAddr.Ri4Output5, Z9.Spcore.Proto.DevAddr.Ri4Output6 };
        internal static Z9.Spcore.Proto.DevAddr[] READER_MAP_RI4 = { Z9.Spcore.Proto.DevAddr.Ri4Keypad1, Z9.Spcore.Proto.DevAddr.Ri4Card1, Z9.Spcore.Proto.DevAddr.Ri4Keypad2, Z9.Spcore.Proto.DevAddr.Ri4Card2 };

        /// <summary>
        /// IO168 has input and output tables only, with 16 and 8 entries in numeric order; no
        /// reader table is declared for it.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_IO168 = { Z9.Spcore.Proto.DevAddr.Io168Input1, Z9.Spcore.Proto.DevAddr.Io168Input2, Z9.Spcore.Proto.DevAddr.Io168Input3, Z9.Spcore.Proto.DevAddr.Io168Input4, Z9.Spcore.Proto.DevAddr.Io168Input5, Z9.Spcore.Proto.DevAddr.Io168Input6, Z9.Spcore.Proto.DevAddr.Io168Input7, Z9.Spcore.Proto.DevAddr.Io168Input8, Z9.Spcore.Proto.DevAddr.Io168Input9, Z9.Spcore.Proto.DevAddr.Io168Input10, Z9.Spcore.Proto.DevAddr.Io168Input11, Z9.Spcore.Proto.DevAddr.Io168Input12, Z9.Spcore.Proto.DevAddr.Io168Input13, Z9.Spcore.Proto.DevAddr.Io168Input14, Z9.Spcore.Proto.DevAddr.Io168Input15, Z9.Spcore.Proto.DevAddr.Io168Input16 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_IO168 = { Z9.Spcore.Proto.DevAddr.Io168Output1, Z9.Spcore.Proto.DevAddr.Io168Output2, Z9.Spcore.Proto.DevAddr.Io168Output3, Z9.Spcore.Proto.DevAddr.Io168Output4, Z9.Spcore.Proto.DevAddr.Io168Output5, Z9.Spcore.Proto.DevAddr.Io168Output6, Z9.Spcore.Proto.DevAddr.Io168Output7, Z9.Spcore.Proto.DevAddr.Io168Output8 };

        /// <summary>
        /// The ZK Inbio input order swaps each numbered pair, putting Input2 before Input1, and
        /// then appends Input9 and Input10. Here position 0 gives ZkInbioInput2, position 1 gives
        /// ZkInbioInput1, and position 2 gives ZkInbioInput9.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_ZK_INBIO_100 = { Z9.Spcore.Proto.DevAddr.ZkInbioInput2, Z9.Spcore.Proto.DevAddr.ZkInbioInput1, Z9.Spcore.Proto.DevAddr.ZkInbioInput9, Z9.Spcore.Proto.DevAddr.ZkInbioInput10 };
        /// <summary>
        /// In each ZK Inbio output table, Output5 is the last entry, after the lower-numbered
        /// outputs that model lists. That gives two entries here, three for the 200 table and five
        /// for the 400 table.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_ZK_INBIO_100 = { Z9.Spcore.Proto.DevAddr.ZkInbioOutput1, Z9.Spcore.Proto.DevAddr.ZkInbioOutput5 };
        /// <summary>
        /// The ZK Inbio reader tables hold keypad addresses only and no card entries, so position n
        /// gives ZkInbioKeypad(n+1).
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_ZK_INBIO_100 = { Z9.Spcore.Proto.DevAddr.ZkInbioKeypad1, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad2 };

        /// <summary>
        /// This table extends the 100 table with the swapped pair Input4, Input3 ahead of Input9
        /// and Input10, giving six entries. As a result, ZkInbioInput9 moves from position 2 to
        /// position 4.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_ZK_INBIO_200 = { Z9.Spcore.Proto.DevAddr.ZkInbioInput2, Z9.Spcore.Proto.DevAddr.ZkInbioInput1, Z9.Spcore.Proto.DevAddr.ZkInbioInput4, Z9.Spcore.Proto.DevAddr.ZkInbioInput3, Z9.Spcore.Proto.DevAddr.ZkInbioInput9, Z9.Spcore.Proto.DevAddr.ZkInbioInput10 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_ZK_INBIO_200 = { Z9.Spcore.Proto.DevAddr.ZkInbioOutput1, Z9.Spcore.Proto.DevAddr.ZkInbioOutput2, Z9.Spcore.Proto.DevAddr.ZkInbioOutput5 };
        /// <summary>
        /// The four keypad entries are in numeric order; unlike the IC and RI reader tables, there
        /// is no card address between them.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_ZK_INBIO_200 = { Z9.Spcore.Proto.DevAddr.ZkInbioKeypad1, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad2, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad3, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad4 };


        /// <summary>
        /// This table has four swapped pairs (2,1,4,3,6,5,8,7) followed by Input9 and Input10, ten
        /// entries in all. Position 5 gives ZkInbioInput5 and position 8 gives ZkInbioInput9.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_ZK_INBIO_400 = { Z9.Spcore.Proto.DevAddr.ZkInbioInput2, Z9.Spcore.Proto.DevAddr.ZkInbioInput1, Z9.Spcore.Proto.DevAddr.ZkInbioInput4, Z9.Spcore.Proto.DevAddr.ZkInbioInput3, Z9.Spcore.Proto.DevAddr.ZkInbioInput6, Z9.Spcore.Proto.DevAddr.ZkInbioInput5, Z9.Spcore.Proto.DevAddr.ZkInbioInput8, Z9.Spcore.Proto.DevAddr.ZkInbioInput7, Z9.Spcore.Proto.DevAddr.ZkInbioInput9, Z9.Spcore.Proto.DevAddr.ZkInbioInput10 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_ZK_INBIO_400 = { Z9.Spcore.Proto.DevAddr.ZkInbioOutput1, Z9.Spcore.Proto.DevAddr.ZkInbioOutput2, Z9.Spcore.Proto.DevAddr.ZkInbioOutput3, Z9.Spcore.Proto.DevAddr.ZkInbioOutput4, Z9.Spcore.Proto.DevAddr.ZkInbioOutput5 };
        /// <summary>
        /// Eight keypad addresses in numeric order, so position 7 gives ZkInbioKeypad8.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_ZK_INBIO_400 = { Z9.Spcore.Proto.DevAddr.ZkInbioKeypad1, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad2, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad3, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad4, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad5, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad6, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad7, Z9.Spcore.Proto.DevAddr.ZkInbioKeypad8 };


        /// <summary>
        /// The ZK tables follow the ZK Inbio ordering with their own DevAddr values, but their
        /// inputs end with Input9 alone and no Input10. That leaves three entries here, so position
        /// 2 gives ZkInput9.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_ZK_100 = { Z9.Spcore.Proto.DevAddr.ZkInput2, Z9.Spcore.Proto.DevAddr.ZkInput1, Z9.Spcore.Proto.DevAddr.ZkInput9 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_ZK_100 = { Z9.Spcore.Proto.DevAddr.ZkOutput1, Z9.Spcore.Proto.DevAddr.ZkOutput5 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_ZK_100 = { Z9.Spcore.Proto.DevAddr.ZkKeypad1, Z9.Spcore.Proto.DevAddr.ZkKeypad2 };

        /// <summary>
        /// Five inputs: the swapped pairs 2,1 and 4,3, then ZkInput9 at position 4.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_ZK_200 = { Z9.Spcore.Proto.DevAddr.ZkInput2, Z9.Spcore.Proto.DevAddr.ZkInput1, Z9.Spcore.Proto.DevAddr.ZkInput4, Z9.Spcore.Proto.DevAddr.ZkInput3, Z9.Spcore.Proto.DevAddr.ZkInput9 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_ZK_200 = { Z9.Spcore.Proto.DevAddr.ZkOutput1, Z9.Spcore.Proto.DevAddr.ZkOutput2, Z9.Spcore.Proto.DevAddr.ZkOutput5 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_ZK_200 = { Z9.Spcore.Proto.DevAddr.ZkKeypad1, Z9.Spcore.Proto.DevAddr.ZkKeypad2, Z9.Spcore.Proto.DevAddr.ZkKeypad3, Z9.Spcore.Proto.DevAddr.ZkKeypad4 };

        /// <summary>
        /// Nine inputs: four swapped pairs, then ZkInput9 at position 8. The output and reader
        /// tables that follow match the Inbio 400 counts of five and eight.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_ZK_400 = { Z9.Spcore.Proto.DevAddr.ZkInput2, Z9.Spcore.Proto.DevAddr.ZkInput1, Z9.Spcore.Proto.DevAddr.ZkInput4, Z9.Spcore.Proto.DevAddr.ZkInput3, Z9.Spcore.Proto.DevAddr.ZkInput6, Z9.Spcore.Proto.DevAddr.ZkInput5, Z9.Spcore.Proto.DevAddr.ZkInput8, Z9.Spcore.Proto.DevAddr.ZkInput7, Z9.Spcore.Proto.DevAddr.ZkInput9 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_ZK_400 = { Z9.Spcore.Proto.DevAddr.ZkOutput1, Z9.Spcore.Proto.DevAddr.ZkOutput2, Z9.Spcore.Proto.DevAddr.ZkOutput3, Z9.Spcore.Proto.DevAddr.ZkOutput4, Z9.Spcore.Proto.DevAddr.ZkOutput5 };
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_ZK_400 = { Z9.Spcore.Proto.DevAddr.ZkKeypad1, Z9.Spcore.Proto.DevAddr.ZkKeypad2, Z9.Spcore.Proto.DevAddr.ZkKeypad3, Z9.Spcore.Proto.DevAddr.ZkKeypad4,Z9.Spcore.Proto.DevAddr.ZkKeypad5, Z9.Spcore.Proto.DevAddr.ZkKeypad6, Z9.Spcore.Proto.DevAddr.ZkKeypad7, Z9.Spcore.Proto.DevAddr.ZkKeypad8 };

        /// <summary>
        /// Inputs come in per-door pairs, REX then door sensor, for doors 1 to 6, so door d uses
        /// positions 2d-2 and 2d-1. For door 3 that is position 4 (DDC08Door3REX) and position 5
        /// (DDC08Door3DoorSensor).
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] INPUT_MAP_MDI_DDC = { Z9.Spcore.Proto.DevAddr.DDC08Door1REX, Z9.Spcore.Proto.DevAddr.DDC08Door1DoorSensor, Z9.Spcore.Proto.DevAddr.DDC08Door2REX, Z9.Spcore.Proto.DevAddr.DDC08Door2DoorSensor, Z9.Spcore.Proto.DevAddr.DDC08Door3REX, Z9.Spcore.Proto.DevAddr.DDC08Door3DoorSensor, Z9.Spcore.Proto.DevAddr.DDC08Door4REX, Z9.Spcore.Proto.DevAddr.DDC08Door4DoorSensor, Z9.Spcore.Proto.DevAddr.DDC08Door5REX, Z9.Spcore.Proto.DevAddr.DDC08Door5DoorSensor, Z9.Spcore.Proto.DevAddr.DDC08Door6REX, Z9.Spcore.Proto.DevAddr.DDC08Door6DoorSensor};
        /// <summary>
        /// One relay per door in door order, so position d-1 gives the relay of door d, across six
        /// entries.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] OUTPUT_MAP_MDI_DDC = { Z9.Spcore.Proto.DevAddr.DDC08Door1Relay, Z9.Spcore.Proto.DevAddr.DDC08Door2Relay ,Z9.Spcore.Proto.DevAddr.DDC08Door3Relay ,Z9.Spcore.Proto.DevAddr.DDC08Door4Relay ,Z9.Spcore.Proto.DevAddr.DDC08Door5Relay ,Z9.Spcore.Proto.DevAddr.DDC08Door6Relay};
        /// <summary>
        /// This table holds two reader entries, for doors 1 and 2, while the input and output
        /// tables cover six doors. Position 2 or higher is outside this array.
        /// </summary>
        internal static readonly Z9.Spcore.Proto.DevAddr[] READER_MAP_MDI_DDC = { Z9.Spcore.Proto.DevAddr.DDC08Door1Reader , Z9.Spcore.Proto.DevAddr.DDC08Door2Reader};

    }
}
