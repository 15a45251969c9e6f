/*
 * Holds a saved position's display name with its numeric position ID, both set only by the
 * constructor and read-only afterwards.
 */
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Forms
{
    public class SavedPositionDataItem
    {
        public SavedPositionDataItem(string name, uint positionID)
        {
            Name = name;
            PositionID = positionID;
        }

        public string Name { get; private set; }
        public uint PositionID { get; private set; }
    }
}
