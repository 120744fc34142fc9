/*
 * Rebuilds the data model from DTM instance data. The first bus category selects a protocol
 * factory, and that factory creates the model. When there is no bus category or no matching
 * factory, the current model is kept.
 */
using System;

using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Model.DataModel;

namespace RENLENIX.Core {
    public class CPreDataModel : CDtmDataModel {

        public CPreDataModel(CRTContext rtContext)
            : base(rtContext) {
        }

        protected override CDtmDataModel ReCreateFromInstanceData(CRTDtmInit dtmInit) {
            if (dtmInit.BusCategories.Length == 0) {
                return this;
            }

            String busCategory = dtmInit.BusCategories[0];
            CDtmProtocolFactory factory = CDtmDefaultProtocolFactory.CreateMatchingProtocolFactory(busCategory);
            if (factory == null) {
                return this;
            }

            return factory.CreateDataModelObject(RTContext);
        }
    }
}
