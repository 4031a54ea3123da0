/*
 * Maps four temperature readings between this model and the IMMSMachineTemperature interface of a
 * server object. The IObject constructor fills the base fields and then reaches CopyFrom through
 * the base class. CopyTo pushes local values back and reports whether anything changed, and
 * CopyProperties copies between two in-memory models.
 */
using System;
using SPF.Client;
using SPF.Client.DataInterface;
using SPF.Client.Schema.Collection;
using SPF.Client.Schema.Interface;
using SPF.Client.Schema.Relationship;
using SPF.Client.Schema.Type;

namespace RENVATEC.Data
{
    /// <summary>
    /// Stores X, Y, Z and Part as doubles; the RENVATECMachine reference is not touched by any of
    /// the copy methods here.
    /// </summary>
    public class RENVATECMachineTemperature : RENVATECModel
    {
        public double RENVATECMachineTemperatureX { get; set; }
        public double RENVATECMachineTemperatureY { get; set; }
        public double RENVATECMachineTemperatureZ { get; set; }
        public double RENVATECMachineTemperaturePart { get; set; }
        public virtual RENVATECMachine RENVATECMachine { get; set; }

        public RENVATECMachineTemperature()
        {
        }

        public RENVATECMachineTemperature(string strUID) : base(strUID)
        {
        }

        public RENVATECMachineTemperature(IObject obj) : base(obj)
        {
        }

        public override void CopyFrom(IObject obj)
        {
            var propertyValue = GetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperatureX", typeof(double));
            if(propertyValue != null)
            {
                RENVATECMachineTemperatureX = (double) propertyValue;
            }

            propertyValue = GetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperatureY", typeof (double));
            if (propertyValue != null)
            {
                RENVATECMachineTemperatureY = (double)propertyValue;
            }

            propertyValue = GetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperatureZ", typeof (double));
            if (propertyValue != null)
            {
                RENVATECMachineTemperatureZ = (double)propertyValue;
            }

            propertyValue = GetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperaturePart", typeof(double));
            if (propertyValue != null)
            {
                RENVATECMachineTemperaturePart = (double)propertyValue;
            }
        }

        public override bool CopyTo(IObject obj)
        {
            // The non-short-circuit | makes every write run even after an earlier one reports a
            // change, where || would skip the later properties; the result is true if the name or
            // any of the four values differed.
            return base.CopyTo(obj) | SetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperatureX", typeof (double), RENVATECMachineTemperatureX) |
                   SetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperatureY", typeof(double), RENVATECMachineTemperatureY) | 
                   SetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperatureZ", typeof(double), RENVATECMachineTemperatureZ) | 
                   SetPropertyValue(obj, "IMMSMachineTemperature", "RENVATECMachineTemperaturePart", typeof(double), RENVATECMachineTemperaturePart);
        }

        public override void CopyProperties(RENVATECModel renvatecModel)
        {
            base.CopyProperties(renvatecModel);
            // When the source is some other model type only the base identity fields are copied
            // and the temperatures stay as they were.
            var renvatecMachineTemperature = renvatecModel as RENVATECMachineTemperature;
            if (renvatecMachineTemperature == null)
            {
                return;
            }

            RENVATECMachineTemperatureX = renvatecMachineTemperature.RENVATECMachineTemperatureX;
            RENVATECMachineTemperatureY = renvatecMachineTemperature.RENVATECMachineTemperatureY;
            RENVATECMachineTemperatureZ = renvatecMachineTemperature.RENVATECMachineTemperatureZ;
            RENVATECMachineTemperaturePart = renvatecMachineTemperature.RENVATECMachineTemperaturePart;
        }
    }
}
