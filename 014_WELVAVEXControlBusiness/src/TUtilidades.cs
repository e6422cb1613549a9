/*
 * Static helpers that test whether text parses as a number, trim a hyphen-separated account code
 * to its parent, and pick one month's balance from a catalog record. They share no state, so they
 * can be called in any order.
 */
using System;

namespace WELVAVEX.ControlBusiness
{
    class TUtilidades
    {
        public static bool IsNumeric(string Expression)
        {
            // Uses the current culture's number format and discards the parsed value, so a null,
            // empty or unparsable string returns false.
            return double.TryParse(Expression, out _);
        }
        public static string ObtenerCuentaPadre(string pCuenta)
        {
            string vPadre = "";
            int vPosi = 0;

            // For "1100-01-03" the last hyphen is at 7, giving "1100-01"; with no hyphen, -1 is
            // clamped to 0, giving an empty string.
            vPosi = pCuenta.LastIndexOf('-');
            vPosi = vPosi >= 0 ? vPosi : 0;
            vPadre = pCuenta.Substring(0, vPosi);
            return vPadre;
        }
        public static decimal ObtenerSaldoPeriodo(WELVAVEX.AccesoTablas.TRegCatalogo pCuenta, DateTime pPeriodo)
        {
            decimal vSaldo;
            vSaldo = 0;

            int vMes = pPeriodo.Month;

            // Month is always 1 to 12, so one case always matches; the year is ignored.
            switch (vMes)
            {
                case 1:
                    vSaldo = pCuenta.Saldo_01;
                    break;
                case 2:
                    vSaldo = pCuenta.Saldo_02;
                    break;
                case 3:
                    vSaldo = pCuenta.Saldo_03;
                    break;
                case 4:
                    vSaldo = pCuenta.Saldo_04;
                    break;
                case 5:
                    vSaldo = pCuenta.Saldo_05;
                    break;
                case 6:
                    vSaldo = pCuenta.Saldo_06;
                    break;
                case 7:
                    vSaldo = pCuenta.Saldo_07;
                    break;
                case 8:
                    vSaldo = pCuenta.Saldo_08;
                    break;
                case 9:
                    vSaldo = pCuenta.Saldo_09;
                    break;
                case 10:
                    vSaldo = pCuenta.Saldo_10;
                    break;
                case 11:
                    vSaldo = pCuenta.Saldo_11;
                    break;
                case 12:
                    vSaldo = pCuenta.Saldo_12;
                    break;
            }

            return vSaldo;
        }
    }
}
