/*
 * Defines the register file numbers for three controller families and their size constants. Each
 * FileNumber enum gives explicit values, mostly laid out as runs where the item for an axis or
 * plot n sits at a fixed base plus n, with some numbers left without a member. A member must be
 * cast to int to pass as the File argument of the link's read and write methods, so changing a
 * value changes which file is addressed.
 */
namespace RMCLinkNET
{
    #region enums
    /// <summary>
    /// RMC100 file numbers: 0 to 33 are single files and 208 to 255 are plot files, with 34 to 207
    /// unassigned.
    /// </summary>
    public enum FileNumber100
    {
        /// <summary>
        /// Status, command and parameter files take one number per axis at bases 0, 8 and 16; for
        /// axis 5 these are 5, 13 and 21.
        /// </summary>
        fn100StatusAxis0 = 0,
        fn100StatusAxis1 = 1,
        fn100StatusAxis2 = 2,
        fn100StatusAxis3 = 3,
        fn100StatusAxis4 = 4,
        fn100StatusAxis5 = 5,
        fn100StatusAxis6 = 6,
        fn100StatusAxis7 = 7,
        fn100CommandAxis0 = 8,
        fn100CommandAxis1 = 9,
        fn100CommandAxis2 = 10,
        fn100CommandAxis3 = 11,
        fn100CommandAxis4 = 12,
        fn100CommandAxis5 = 13,
        fn100CommandAxis6 = 14,
        fn100CommandAxis7 = 15,
        fn100ParameterAxis0 = 16,
        fn100ParameterAxis1 = 17,
        fn100ParameterAxis2 = 18,
        fn100ParameterAxis3 = 19,
        fn100ParameterAxis4 = 20,
        fn100ParameterAxis5 = 21,
        fn100ParameterAxis6 = 22,
        fn100ParameterAxis7 = 23,
        fn100StepTable = 24,
        fn100I2ERisingEdges = 25,
        fn100I2EFallingEdges = 26,
        fn100StatusMap = 27,
        fn100ProfileTable = 28,
        fn100PlotType = 29,
        fn100DIORegs = 30,
        fn100PlotTime = 31,
        fn100ParamError = 32,
        fn100FWRev = 33,
        /// <summary>
        /// Plot files are 208 + 6 × axis + set for 8 axes and 6 sets, matching rmc100MaxAxes and
        /// rmc100PlotFilesPerAxis; axis 3 set 2 is 208 + 18 + 2 = 228, and axis 7 set 5 ends the
        /// range at 255.
        /// </summary>
        fn100PlotAxis0Set0 = 208,
        fn100PlotAxis0Set1 = 209,
        fn100PlotAxis0Set2 = 210,
        fn100PlotAxis0Set3 = 211,
        fn100PlotAxis0Set4 = 212,
        fn100PlotAxis0Set5 = 213,
        fn100PlotAxis1Set0 = 214,
        fn100PlotAxis1Set1 = 215,
        fn100PlotAxis1Set2 = 216,
        fn100PlotAxis1Set3 = 217,
        fn100PlotAxis1Set4 = 218,
        fn100PlotAxis1Set5 = 219,
        fn100PlotAxis2Set0 = 220,
        fn100PlotAxis2Set1 = 221,
        fn100PlotAxis2Set2 = 222,
        fn100PlotAxis2Set3 = 223,
        fn100PlotAxis2Set4 = 224,
        fn100PlotAxis2Set5 = 225,
        fn100PlotAxis3Set0 = 226,
        fn100PlotAxis3Set1 = 227,
        fn100PlotAxis3Set2 = 228,
        fn100PlotAxis3Set3 = 229,
        fn100PlotAxis3Set4 = 230,
        fn100PlotAxis3Set5 = 231,
        fn100PlotAxis4Set0 = 232,
        fn100PlotAxis4Set1 = 233,
        fn100PlotAxis4Set2 = 234,
        fn100PlotAxis4Set3 = 235,
        fn100PlotAxis4Set4 = 236,
        fn100PlotAxis4Set5 = 237,
        fn100PlotAxis5Set0 = 238,
        fn100PlotAxis5Set1 = 239,
        fn100PlotAxis5Set2 = 240,
        fn100PlotAxis5Set3 = 241,
        fn100PlotAxis5Set4 = 242,
        fn100PlotAxis5Set5 = 243,
        fn100PlotAxis6Set0 = 244,
        fn100PlotAxis6Set1 = 245,
        fn100PlotAxis6Set2 = 246,
        fn100PlotAxis6Set3 = 247,
        fn100PlotAxis6Set4 = 248,
        fn100PlotAxis6Set5 = 249,
        fn100PlotAxis7Set0 = 250,
        fn100PlotAxis7Set1 = 251,
        fn100PlotAxis7Set2 = 252,
        fn100PlotAxis7Set3 = 253,
        fn100PlotAxis7Set4 = 254,
        fn100PlotAxis7Set5 = 255
    }


    /// <summary>
    /// RMC70 file numbers start at 7 and leave 22, 26 to 29 and 57 to 63 without a member.
    /// </summary>
    public enum FileNumber70
    {
        fn70ControllerInfo = 7,
        /// <summary>
        /// Four axes: status files 8 to 11 and parameter files 12 to 15, each the base plus the
        /// axis number.
        /// </summary>
        fn70StatusAxis0 = 8,
        fn70StatusAxis1 = 9,
        fn70StatusAxis2 = 10,
        fn70StatusAxis3 = 11,
        fn70ParameterAxis0 = 12,
        fn70ParameterAxis1 = 13,
        fn70ParameterAxis2 = 14,
        fn70ParameterAxis3 = 15,
        fn70CommandArea = 16,
        fn70IndDataMap = 17,
        fn70IndDataValues = 18,
        fn70AxisAssign = 19,
        fn70ControllerRegs = 20,
        fn70CommConfig = 21,
        fn70DiscreteIO = 23,
        fn70TaskStatus = 24,
        fn70LrgCommandArea = 25,
        fn70ImageArea = 30,
        fn70PlotSchema = 31,
        /// <summary>
        /// Eight plots, each with three files in blocks of eight: CfgSts at 32 + n, DynUA at 40 + n
        /// and StaticUA at 48 + n, so plot 6 uses 38, 46 and 54.
        /// </summary>
        fn70Plot0CfgSts = 32,
        fn70Plot1CfgSts = 33,
        fn70Plot2CfgSts = 34,
        fn70Plot3CfgSts = 35,
        fn70Plot4CfgSts = 36,
        fn70Plot5CfgSts = 37,
        fn70Plot6CfgSts = 38,
        fn70Plot7CfgSts = 39,
        fn70Plot0DynUA = 40,
        fn70Plot1DynUA = 41,
        fn70Plot2DynUA = 42,
        fn70Plot3DynUA = 43,
        fn70Plot4DynUA = 44,
        fn70Plot5DynUA = 45,
        fn70Plot6DynUA = 46,
        fn70Plot7DynUA = 47,
        fn70Plot0StaticUA = 48,
        fn70Plot1StaticUA = 49,
        fn70Plot2StaticUA = 50,
        fn70Plot3StaticUA = 51,
        fn70Plot4StaticUA = 52,
        fn70Plot5StaticUA = 53,
        fn70Plot6StaticUA = 54,
        fn70Plot7StaticUA = 55,
        fn70VarCurValues = 56,
        fn70VarInitValues = 64
    }
    /// <summary>
    /// RMC150 numbering follows the RMC70 layout from ControllerInfo at 7 but for 16 axes, so the
    /// later files sit at different numbers; DiscreteIO, for example, is 23 on the RMC70 and 47
    /// here.
    /// </summary>
    public enum FileNumber150
    {
        fn150ControllerInfo = 7,
        /// <summary>
        /// Status files 8 to 23 and parameter files 24 to 39 give axis n the numbers 8 + n and 24 +
        /// n; axis 12 uses 20 and 36.
        /// </summary>
        fn150StatusAxis0 = 8,
        fn150StatusAxis1 = 9,
        fn150StatusAxis2 = 10,
        fn150StatusAxis3 = 11,
        fn150StatusAxis4 = 12,
        fn150StatusAxis5 = 13,
        fn150StatusAxis6 = 14,
        fn150StatusAxis7 = 15,
        fn150StatusAxis8 = 16,
        fn150StatusAxis9 = 17,
        fn150StatusAxis10 = 18,
        fn150StatusAxis11 = 19,
        fn150StatusAxis12 = 20,
        fn150StatusAxis13 = 21,
        fn150StatusAxis14 = 22,
        fn150StatusAxis15 = 23,
        fn150ParameterAxis0 = 24,
        fn150ParameterAxis1 = 25,
        fn150ParameterAxis2 = 26,
        fn150ParameterAxis3 = 27,
        fn150ParameterAxis4 = 28,
        fn150ParameterAxis5 = 29,
        fn150ParameterAxis6 = 30,
        fn150ParameterAxis7 = 31,
        fn150ParameterAxis8 = 32,
        fn150ParameterAxis9 = 33,
        fn150ParameterAxis10 = 34,
        fn150ParameterAxis11 = 35,
        fn150ParameterAxis12 = 36,
        fn150ParameterAxis13 = 37,
        fn150ParameterAxis14 = 38,
        fn150ParameterAxis15 = 39,
        fn150CommandArea = 40,
        fn150IndDataMap = 41,
        fn150IndDataValues = 42,
        fn150AxisAssign = 43,
        fn150ControllerRegs = 44,
        fn150CommConfig = 45,
        /// <summary>
        /// 46 has no member, and 49 to 55, 57 to 71 and 73 to 93 are also unassigned.
        /// </summary>
        fn150DiscreteIO = 47,
        fn150TaskStatus = 48,
        fn150VarCurValues = 56,
        fn150VarInitValues = 72,
        fn150ImageArea = 94,
        fn150PlotSchema = 95,
        /// <summary>
        /// Plot CfgSts and DynUA files are 96 + n and 104 + n for plots 0 to 7.
        /// </summary>
        fn150Plot0CfgSts = 96,
        fn150Plot1CfgSts = 97,
        fn150Plot2CfgSts = 98,
        fn150Plot3CfgSts = 99,
        fn150Plot4CfgSts = 100,
        fn150Plot5CfgSts = 101,
        fn150Plot6CfgSts = 102,
        fn150Plot7CfgSts = 103,
        fn150Plot0DynUA = 104,
        fn150Plot1DynUA = 105,
        fn150Plot2DynUA = 106,
        fn150Plot3DynUA = 107,
        fn150Plot4DynUA = 108,
        fn150Plot5DynUA = 109,
        fn150Plot6DynUA = 110,
        fn150Plot7DynUA = 111,
        /// <summary>
        /// Each plot has four static files at 112 + 4 × plot + index; plot 5 index 2 is 112 + 20 +
        /// 2 = 134, and plot 7 index 3 ends the enum at 143.
        /// </summary>
        fn150Plot0StaticUA0 = 112,
        fn150Plot0StaticUA1 = 113,
        fn150Plot0StaticUA2 = 114,
        fn150Plot0StaticUA3 = 115,
        fn150Plot1StaticUA0 = 116,
        fn150Plot1StaticUA1 = 117,
        fn150Plot1StaticUA2 = 118,
        fn150Plot1StaticUA3 = 119,
        fn150Plot2StaticUA0 = 120,
        fn150Plot2StaticUA1 = 121,
        fn150Plot2StaticUA2 = 122,
        fn150Plot2StaticUA3 = 123,
        fn150Plot3StaticUA0 = 124,
        fn150Plot3StaticUA1 = 125,
        fn150Plot3StaticUA2 = 126,
        fn150Plot3StaticUA3 = 127,
        fn150Plot4StaticUA0 = 128,
        fn150Plot4StaticUA1 = 129,
        fn150Plot4StaticUA2 = 130,
        fn150Plot4StaticUA3 = 131,
        fn150Plot5StaticUA0 = 132,
        fn150Plot5StaticUA1 = 133,
        fn150Plot5StaticUA2 = 134,
        fn150Plot5StaticUA3 = 135,
        fn150Plot6StaticUA0 = 136,
        fn150Plot6StaticUA1 = 137,
        fn150Plot6StaticUA2 = 138,
        fn150Plot6StaticUA3 = 139,
        fn150Plot7StaticUA0 = 140,
        fn150Plot7StaticUA1 = 141,
        fn150Plot7StaticUA2 = 142,
        fn150Plot7StaticUA3 = 143

    }
    /// <summary>
    /// Several members share a value: 8 is held by rmc100RegsPerStep, rmc100RegsPerI2EInput and
    /// rmc100MaxAxes, and 6 by rmc100CmdRegsPerAxis and rmc100PlotFilesPerAxis. ToString or
    /// Enum.GetName on a shared value may return any of its names, so compare these by value, not
    /// by name.
    /// </summary>
    public enum Constants100
    {
        rmc100StsRegsPerAxis = 10,
        rmc100CmdRegsPerAxis = 6,
        rmc100ParamRegsPerAxis = 16,
        rmc100RegsPerStep = 8,
        rmc100RegsPerI2EInput = 8,
        rmc100RegsPerProfile = 4,
        /// <summary>
        /// With 1024 registers per plot file and 6 plot files per axis, one axis spans 6 × 1024 =
        /// 6144 plot registers.
        /// </summary>
        rmc100RegsPerPlotFile = 1024,
        rmc100MaxAxes = 8,
        rmc100PlotFilesPerAxis = 6,

        /// <summary>
        /// These four start a separate run 0 to 3 in the same enum; none of their values collides
        /// with the counts above.
        /// </summary>
        rmc100PTPrecision = 0,
        rmc100PTCommands = 1,
        rmc100PTEvents = 2,
        rmc100PTCounts = 3
    }
    /// <summary>
    /// Holds only the per-axis command register count, 10, the same value as
    /// rmc70LrgCmdRegsPerAxis.
    /// </summary>
    public enum Constants150
    {

        rmc150CmdRegsPerAxis = 10
    }
    public enum Constants70
    {

        /// <summary>
        /// Two per-axis command register counts: 6, as for the RMC100, and 10 for the Lrg form, as
        /// for the RMC150.
        /// </summary>
        rmc70CmdRegsPerAxis = 6,
        rmc70LrgCmdRegsPerAxis = 10
    }
    #endregion
}
