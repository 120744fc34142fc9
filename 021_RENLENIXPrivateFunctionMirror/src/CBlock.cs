/*
 * A process block whose tags are parameters and which copies its values from a model. Exchange
 * selects the block in a block exchange created by the model, using this block's Key. It then
 * hands each parameter the matching parameter exchange, looked up by the parameter's name.
 * SelfClone goes through the protected copy constructor.
 */
using System;
using System.Xml.Serialization;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Mirror {
    public class CBlock : CProcessBlock {

        #region Initialize

        public CBlock()
            : base() {
        }

        protected CBlock( CBlock block )
            : base( block ) {
        }

        /// <summary>
        /// Creating every tag as a CParameter is what lets Exchange cast each entry of Tags to
        /// CParameter.
        /// </summary>
        protected override CProcessTag CreateTag(string tagName, TypeCode type)
        {
            return new CParameter(tagName, type);
        }

        #endregion
        
        #region Exchange

        /// <summary>
        /// Returns false at once if the key cannot be selected. Otherwise the &amp;= does not
        /// short-circuit, so every parameter is exchanged even after one fails, and the result is
        /// true only if all succeed.
        /// </summary>
        public bool Exchange( CModelBase modelBase ) {
            IBlockExchange block = modelBase.CreateBlockExchange();
            if( ! block.Select( this.Key ) ) return false;
            bool bResult = true;
            for( int i = 0; i < this.Tags.Count; i ++ ) {
                CParameter dest = (CParameter)this.Tags[i];
                IParameterExchange param = block.GetParameterExchange( dest.Name );
                bResult &= dest.Exchange( param );
            }
            return bResult;
        }

        #endregion
    
        public override ICloneSource  SelfClone(ICloneProvider provider) {  return new CBlock( this );  }
    }

}
