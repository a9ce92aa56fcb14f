namespace Pelvera.SPInsight.Core.Common
{

    /// <summary>
    /// Represents Evaluation Type
    /// </summary>
    public enum EvalTypeEnum
    {
        /// <summary>
        /// Evaluation expired
        /// </summary>
        Expired = 0,

        /// <summary>
        /// Trial (Evaluation) Version
        /// </summary>
        Eval = 1,

        /// <summary>
        /// Registered product
        /// </summary>
        Full = 2,

        /// <summary>
        /// NFR License
        /// </summary>
        NFRLicense = 3,

        /// <summary>
        /// MultiServer License
        /// </summary>
        MultiServer = 4,

        /// <summary>
        /// Consulting License
        /// </summary>
        Consulting =5,
        // Members the callers in 001, 004 and 010 use.
        Demo,
        Enterprise,
        EvalType,
        EvalVersion,
        ExpiredEvalType,
        NonEnterprise,
        None,
        Premium,
        Trial
    }

    /// <summary>
    /// Confirmation type for SettingsCopier/Mover
    /// </summary>
    public enum SettingsCopierConfirmationType
    {
        /// <summary>
        /// Leave source task settings file as it is
        /// </summary>
        LeaveAsIs = 0,

        /// <summary>
        /// Copy settings to the destination task settings file
        /// </summary>
        CopySettings = 1,

        /// <summary>
        /// Move settings to the destination task settings file and dekete the source file, move reports if desired.
        /// </summary>
        MoveSettings = 2
    }
}
