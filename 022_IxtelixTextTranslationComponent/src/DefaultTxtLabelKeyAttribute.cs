using System;
using ComponentModel = System.ComponentModel;

namespace Ixtelix.TextTranslation.Component {

    /// <summary>
    /// プロパティのデフォルト値として TxtLabelKey.Empty を提供します。
    /// </summary>
    [AttributeUsage(AttributeTargets.Method | AttributeTargets.Property)]
    public class DefaultTxtLabelKeyAttribute : ComponentModel.DefaultValueAttribute {


        /// <summary>
        /// DefaultTxtLabelKeyAttribute クラスのインスタンスを初期化します。
        /// </summary>
        public DefaultTxtLabelKeyAttribute()
            : base(TxtLabelKey.Empty) {
        }
    }

}
