/*
 * Checks single-record jobs of TActivos and TOperacion against the database behind the Registro
 * fixture, all under company 14100. Records are keyed by a per-run number taken from the clock,
 * and the Activo helper builds an asset whose Num_Activo is that number, so each test writes rows
 * of its own. The branch test inserts its row directly through TInsert and then reads it back
 * through the façade.
 */
using System;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the fixed-assets façade (TActivos) and of TOperacion; companies 14100-14199.</summary>
    public class ActivosTests : IClassFixture<Registro>
    {
        const int Empresa = 14100;
        readonly string _Llave;
        // Each run works with numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Numero = (int)(DateTime.Now.Ticks % 1000000) + 1;

        public ActivosTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        /// <summary>
        /// Every asset it builds shares the run's Num_Activo; only the earlier number passed in
        /// differs.
        /// </summary>
        TREG_Contratos_Detalle Activo(string pNum_Anterior)
        {
            return new TREG_Contratos_Detalle
            {
                id_empresa = Empresa, Num_Activo = _Numero, Num_Anterior = pNum_Anterior, Descripcion = "Montacargas",
                fecha_compra = new DateTime(2024, 1, 15), FechaCierre = new DateTime(2024, 1, 31), valor_compra = 1500
            };
        }

        [Fact]
        public void Activos_GuardarYConsultarPorNumeroYPorNumeroAnterior()
        {
            Assert.Equal("", new TActivos().Activos_Guardar(_Llave, Activo("AF-" + _Numero)));

            var porNumero = new TActivos().Activos_Consulta(_Llave, Empresa, _Numero);
            Assert.Equal("Montacargas", porNumero.Descripcion);
            // Activos_Consulta_String looks the asset up by its earlier number instead of
            // Num_Activo.
            var porTexto = new TActivos().Activos_Consulta_String(_Llave, Empresa, "AF-" + _Numero);
            Assert.Equal(_Numero, porTexto.Num_Activo);
        }

        [Fact]
        public void Contratos_GuardarNumeraElContratoYLaConsultaLoLee()
        {
            var contrato = new TREG_Contratos { Empresa = Empresa, Numero_Contrato = "C-" + _Numero, Monto_Contrato = 900 };
            string respuesta = new TActivos().Contratos_Guardar(_Llave, contrato);

            // Guardar answers "ID:" followed by the new contract's number, and the lookup below
            // uses that number.
            Assert.StartsWith("ID:", respuesta);
            int id = int.Parse(respuesta.Substring(3));
            Assert.Equal("C-" + _Numero, new TActivos().Contratos_Consulta(_Llave, Empresa, id).Numero_Contrato);
        }

        [Fact]
        public void Contrato_Detalle_InsertRechazaUnNumeroAnteriorRepetido()
        {
            var linea = Activo("CD-" + _Numero);
            linea.Contrato_id = _Numero;
            Assert.StartsWith("ID:", new TActivos().Contrato_Detalle_Insert(_Llave, linea));

            var repetida = Activo("CD-" + _Numero);
            // The second line repeats the earlier number and is refused with a message that names
            // that number.
            Assert.Equal("Ya existe un activo con número CD-" + _Numero + ".", new TActivos().Contrato_Detalle_Insert(_Llave, repetida));
        }

        [Fact]
        public void Cierre_LaLlaveEsEmpresaAnoYMes()
        {
            int ano = 2000 + _Numero % 500;
            // Guardar answers with the saved year, and two months of one year are separate rows,
            // so both saves succeed.
            Assert.Equal(ano.ToString(), new TActivos().Cierre_Guardar(_Llave, new TRegAFCierre { Empresa = Empresa, Ano = ano, Mes = 1, Usuario = "enero" }));
            Assert.Equal(ano.ToString(), new TActivos().Cierre_Guardar(_Llave, new TRegAFCierre { Empresa = Empresa, Ano = ano, Mes = 2, Usuario = "febrero" }));

            Assert.Equal("febrero", new TActivos().Cierre_Consulta(_Llave, Empresa, ano, 2).Usuario);
            Assert.Equal("", new TActivos().Cierre_Eliminar(_Llave, Empresa, ano, 1));
            Assert.Equal("febrero", new TActivos().Cierre_Consulta(_Llave, Empresa, ano, 2).Usuario);
            // A missing closing comes back as a record with Ano 0, not null.
            Assert.Equal(0, new TActivos().Cierre_Consulta(_Llave, Empresa, ano, 1).Ano);
        }

        [Fact]
        public void UnaLlaveInvalidaNoGuardaNiConsulta()
        {
            // An unknown key is refused, with the message given either as the return value or in
            // MsgError.
            Assert.Equal("Conexión inválida", new TActivos().Activos_Guardar("llave-falsa", Activo("X-" + _Numero)));
            Assert.Equal("Conexión inválida", new TOperacion().Sucursal_Consulta("llave-falsa", Empresa, 1).MsgError);
        }

        [Fact]
        public void Sucursal_ConsultaLeeLaSucursalBajoLosNombresDelRegistro()
        {
            // Keeps the branch inside short range at 1 to 30000; for example, _Numero 123456 gives
            // 3457.
            short sucursal = (short)(_Numero % 30000 + 1);
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            TInsert smt = new TInsert(t.Conexion);
            smt.Table = "Sucursal";
            smt.Into("Emp_Id", new TValue(Empresa));
            smt.Into("Suc_Id", new TValue(sucursal));
            smt.Into("Suc_Nombre", new TValue("Central"));
            smt.Into("Suc_Activo", new TValue(true));
            Assert.True(smt.Execute(), smt.MSG_Error);
            t.Conexion.Close();

            var reg = new TOperacion().Sucursal_Consulta(_Llave, Empresa, sucursal);
            // The façade maps the Suc_ columns onto Nombre and Activo.
            Assert.Equal("Central", reg.Nombre);
            Assert.True(reg.Activo);
        }
    }
}
