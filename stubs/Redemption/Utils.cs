// Part of the Redemption stand-in (see Session.cs): MAPIUtils, for single properties and entry IDs.
using System;

namespace Redemption
{
    public class MAPIUtils
    {
        /// <summary>The value of the property on a folder or message, or null when it is not set.</summary>
        public object HrGetOneProp(object MAPIProp, int PropTag)
        {
            var folder = MAPIProp as RDOFolder;
            return folder != null ? folder.Data.Props.Get(PropTag) : ((RDOMail)MAPIProp).Data.Props.Get(PropTag);
        }

        public void HrSetOneProp(object MAPIProp, int PropTag, object Value, bool bSave = true)
        {
            var folder = MAPIProp as RDOFolder;
            if (folder != null)
            {
                folder.Data.Props.Set(PropTag, Value);
                if (bSave) folder.Pst.Save();
                return;
            }
            var mail = (RDOMail)MAPIProp;
            mail.Data.Props.Set(PropTag, Value);
            if (bSave) mail.Save();
        }

        /// <summary>A binary value as upper-case hex, the form entry IDs take.</summary>
        public string HrArrayToString(object Value)
        {
            return Session.ToHex((byte[])Value);
        }

        public void Cleanup()
        {
        }
    }
}
