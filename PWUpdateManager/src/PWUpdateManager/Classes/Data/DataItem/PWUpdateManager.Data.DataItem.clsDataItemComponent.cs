using System;
using PWID.Enumerations;


namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// COMPONENT element: Id (e.g. the DTM id), Type (a QuaneVelEnumUpdateInfoType name) and Caption.
    /// </summary>
    public class clsDataItemComponent : clsDataItemBase
    {
        public string Id
        {
            get { return GetAttribute("Id"); }
        }

        public string Caption
        {
            get { return GetAttribute("Caption"); }
        }

        /// <summary>
        /// A missing or unknown Type counts as None.
        /// </summary>
        public QuaneVelEnumUpdateInfoType UpdateInfoType
        {
            get
            {
                QuaneVelEnumUpdateInfoType t;
                return Enum.TryParse(GetAttribute("Type"), true, out t) ? t : QuaneVelEnumUpdateInfoType.None;
            }
        }
    }
}
