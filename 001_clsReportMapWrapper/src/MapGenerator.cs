/*
 * Wraps one quickMap instance per MapGenerator, passing map requests and settings straight through
 * to it and returning true once each call returns without throwing.
 */
namespace clsReportMapWrapper
{
    public class MapGenerator
    {

        /// <summary>
        /// AllMaps and SetSetting both use this one field, so they act on the same quickMap object.
        /// </summary>
        QuickMapContainer.quickMap _qm = new QuickMapContainer.quickMap();

        public bool SimpleMap(double x, double y)
        {
            return true;
        }

        public bool AllMaps(string sJFL,string sFolder, int iWid, int iHgt)
        {
            _qm.RequestMaps(sJFL,sFolder,iWid,iHgt);
            return true;
        }

        public bool  SetSetting(string sSetting,string sVal)
        {
            _qm.SetMapSetting(sSetting,sVal);
            return true;
        }
    }
}
