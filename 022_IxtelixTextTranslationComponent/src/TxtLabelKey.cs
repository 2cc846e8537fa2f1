using System;
using ComponentModel = System.ComponentModel;

namespace Ixtelix.TextTranslation.Component {

    /// <summary>
    /// Key of a translated label: record number in the label file and index of the text part
    /// in that record. The default value (0, 0) is the empty key.
    /// </summary>
    [Serializable]
    [ComponentModel.TypeConverter(typeof(TxtLabelKeyConverter))]
    public struct TxtLabelKey {

        /// <summary>The empty key.</summary>
        public static readonly TxtLabelKey Empty = default(TxtLabelKey);

        private readonly int recordNumber;
        private readonly int index;

        public TxtLabelKey(int recordNumber, int index) {
            this.recordNumber = recordNumber;
            this.index = index;
        }

        public int RecordNumber {
            get { return recordNumber; }
        }

        public int Index {
            get { return index; }
        }

        [ComponentModel.Browsable(false)]
        public bool IsEmpty {
            get { return recordNumber == 0 && index == 0; }
        }
    }
}
