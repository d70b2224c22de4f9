using PWUtil5;
using PWUpDownload.BusinessObjects;
using PWID.Interfaces;

namespace PWUpDownload {
    /// <summary>
    /// Defines settings that are to pick up by any class
    /// </summary>
    sealed class GlobalVariables {
        /// <summary>
        /// Main language
        /// </summary>
        public static clsLanguage MainLanguage;

        /// <summary>
        /// Error behaviour can be <see cref="ErrorBehaviourEnum.ABORT"/> or <see cref="ErrorBehaviourEnum.CONTINUE"/>.
        /// Must be set for using it globally.
        /// </summary>
        public static ErrorBehaviourEnum ErrorBehaviour;

        /// <summary>
        /// PW error logger. Used to add node specific incompatibilities.
        /// </summary>
        public static IQuaneVelErrorHandler PWErrorHandler;
    }
}
