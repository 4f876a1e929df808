// Stand-in for the maker's Guardata base entity (LORVAVEX.MINETRA.Satelites.Guardata.Core), which
// is not to be had: one ledger document, with the properties that the program and its library use,
// and FieldNames, the column that each property is read from: each defaults to its column's name,
// and ID names NUM_DOC.
using System;

namespace LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
{
    public class CLS_gMaestraInfo
    {
        public int ID { get; set; }
        public int AgrupacionId { get; set; }
        public int Año { get; set; }
        public string Mes { get; set; }
        public string Origen { get; set; }
        public string TipoComprobante { get; set; }
        public string Serie { get; set; }
        public string Folio { get; set; }
        public string uuid { get; set; }
        public string RFCEmisor { get; set; }
        public string RazonSocialEmisor { get; set; }
        public string RFCReceptor { get; set; }
        public string RazonSocialReceptor { get; set; }
        public decimal Subtotal { get; set; }
        public decimal Descuento { get; set; }
        public decimal Iva { get; set; }
        public decimal Total { get; set; }
        public string Moneda { get; set; }
        public decimal TipoDeCambio { get; set; }
        public bool SeConvirtioMXN { get; set; }
        public bool Cancelado { get; set; }
        public bool CanceladoContabilizado { get; set; }
        public string AcuseCancelado { get; set; }
        public string Informacion { get; set; }
        public bool IsValid { get; set; }
        public string XML { get; set; }
        public int IdPDF { get; set; }
        public string ClaveNomina { get; set; }
        public string TipoNomina { get; set; }
        public string PeriodicidadPago { get; set; }
        public DateTime FechaTimbrado { get; set; }
        public DateTime FechaPago { get; set; }
        public DateTime FechaFacturacion { get; set; }
        public DateTime FechaGeneracionPoliza { get; set; }
        public DateTime FechaCambioEstatus { get; set; }
        public bool PolizaGenerada { get; set; }
        public decimal ISHPorcentaje { get; set; }
        public decimal ISHImporte { get; set; }
        public decimal MontoPago { get; set; }
        public string VersionCFDI { get; set; }
        public string FormaDePago { get; set; }
        public string MetodoDePago { get; set; }
        public string EstatusSAT { get; set; }
        public string FechaIniSAT { get; set; }
        public string FechaUltSAT { get; set; }
        public string LugarExpedicion { get; set; }
        public string Observaciones1 { get; set; }
        public string Observaciones2 { get; set; }
        public string Observaciones3 { get; set; }
        public string Observaciones4 { get; set; }
        public string Observaciones5 { get; set; }

        public class FieldNames
        {
            public string ID { get; set; } = "NUM_DOC";
            public string AgrupacionId { get; set; } = "AgrupacionId";
            public string Año { get; set; } = "Año";
            public string Mes { get; set; } = "Mes";
            public string Origen { get; set; } = "Origen";
            public string TipoComprobante { get; set; } = "TipoComprobante";
            public string Serie { get; set; } = "Serie";
            public string Folio { get; set; } = "Folio";
            public string uuid { get; set; } = "uuid";
            public string Sucursal { get; set; } = "Sucursal";
            public string RFCEmisor { get; set; } = "RFCEmisor";
            public string RazonSocialEmisor { get; set; } = "RazonSocialEmisor";
            public string RFCReceptor { get; set; } = "RFCReceptor";
            public string RazonSocialReceptor { get; set; } = "RazonSocialReceptor";
            public string Subtotal { get; set; } = "Subtotal";
            public string Descuento { get; set; } = "Descuento";
            public string Iva { get; set; } = "Iva";
            public string Total { get; set; } = "Total";
            public string Moneda { get; set; } = "Moneda";
            public string TipoDeCambio { get; set; } = "TipoDeCambio";
            public string Cancelado { get; set; } = "Cancelado";
            public string CanceladoContabilizado { get; set; } = "CanceladoContabilizado";
            public string AcuseCancelado { get; set; } = "AcuseCancelado";
            public string FechaCancelacion { get; set; } = "FechaCancelacion";
            public string FechaCambioEstatus { get; set; } = "FechaCambioEstatus";
            public string Informacion { get; set; } = "Informacion";
            public string IsValid { get; set; } = "IsValid";
            public string XML { get; set; } = "XML";
            public string IdPDF { get; set; } = "IdPDF";
            public string ClaveNomina { get; set; } = "ClaveNomina";
            public string TipoNomina { get; set; } = "TipoNomina";
            public string PeriodicidadPago { get; set; } = "PeriodicidadPago";
            public string FechaTimbrado { get; set; } = "FechaTimbrado";
            public string FechaPago { get; set; } = "FechaPago";
            public string FechaFacturacion { get; set; } = "FechaFacturacion";
            public string FechaGeneracionPoliza { get; set; } = "FechaGeneracionPoliza";
            public string PolizaGenerada { get; set; } = "PolizaGenerada";
            public string ISHPorcentaje { get; set; } = "ISHPorcentaje";
            public string ISHImporte { get; set; } = "ISHImporte";
            public string MontoPago { get; set; } = "MontoPago";
            public string VersionCFDI { get; set; } = "VersionCFDI";
            public string FormaDePago { get; set; } = "FormaDePago";
            public string MetodoDePago { get; set; } = "MetodoDePago";
            public string EstatusSAT { get; set; } = "EstatusSAT";
            public string FechaIniSAT { get; set; } = "FechaIniSAT";
            public string FechaUltSAT { get; set; } = "FechaUltSAT";
            public string LugarExpedicion { get; set; } = "LugarExpedicion";
            public string Observaciones1 { get; set; } = "Observaciones1";
            public string Observaciones2 { get; set; } = "Observaciones2";
            public string Observaciones3 { get; set; } = "Observaciones3";
            public string Observaciones4 { get; set; } = "Observaciones4";
            public string Observaciones5 { get; set; } = "Observaciones5";
        }
    }
}
