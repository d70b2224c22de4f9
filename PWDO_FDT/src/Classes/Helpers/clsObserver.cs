namespace PWDO_FDT.Classes.Helpers
{
    #region Using Directives

    using System;

    #endregion Using Directives

	/// <summary>
	/// Klasse, für die FDT-Observer-Funktionalität zum versenden an andere DTMs
	/// </summary>
    internal class clsObserver
    {
        #region Variablen

        /// <summary>
        /// Id des Observers
        /// </summary>
        private String m_Id;

        /// <summary>
        /// Verbindung zum Observer selbst
        /// </summary>
        private Object m_Observer;

        #endregion Variablen

        #region Properties

        /// <summary>
        /// Eigenschaft, die die Id des Observers angibt
        /// </summary>
        internal String Id
        {
            get
            {
                return m_Id;
            }
        } //Id

        /// <summary>
        /// Eigenschaft, die die Observer-Schnittstelle angibt
        /// </summary>
        internal Object Observer
        {
            get
            {
                return m_Observer;
            }
        } //Observer

        #endregion Properties

        #region .ctor

        /// <summary>
        /// .ctor
        /// </summary>
        /// <param name="id">Id des Observers</param>
        /// <param name="observer">Interface des Observers</param>
        public clsObserver(String id, Object observer)
		{
			// Holds the id and observer as given; neither is checked and neither can be changed
			// afterwards.
			m_Id = id;
			m_Observer = observer;
		} //clsObserver

		#endregion .ctor

	} //clsObserver

} //PWDO_FDT.Classes.Helpers
