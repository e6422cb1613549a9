/*
 * Applies the configured color scheme to the form's labels, text boxes, radio buttons and buttons,
 * and maps keys to the button handlers. Because the designer sets KeyPreview, the form's KeyDown
 * sees keys before the focused text box.
 */
using FlexCell;
using Newtonsoft.Json;
using System;
using System.Windows.Forms;

namespace WELVAVEX.PlanLealtad
{
    public partial class FrmSolicitaTarjeta : Form
    { 
        private void Cambiar_Formato_Pantalla()
        {
            foreach (Control c in this.Controls)
            {
                // Nested inside the outer loop, this pass runs once per top-level control and sets
                // the same colors each time.
                foreach (Control c2 in this.Controls)
                {
                    // The title label is skipped, keeping its designer-set white text over the
                    // banner image.
                    if (c2 is Label lbl) { if (lbl.Name.ToLower() != "lbltitulo") lbl.ForeColor = configuracion.colores.ColorLetraFondoOscuro; }
                    if (c2 is TextBox) c2.ForeColor = configuracion.colores.ColorLetraFondoClaro;
                    if (c2 is RadioButton) c2.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                }
                if (c is Button btn)
                {
                    btn.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                    btn.FlatAppearance.MouseDownBackColor = configuracion.colores.ColorOtrasFormas;
                    btn.FlatAppearance.MouseOverBackColor = configuracion.colores.ColorOtrasFormas;
                }
                // The form's buttons sit inside pnl_Botones rather than directly on the form, so
                // they get their colors here.
                foreach (Control c2 in pnl_Botones.Controls)
                {
                    if (c2 is Button btn2)
                    {
                        btn2.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                        btn2.FlatAppearance.MouseDownBackColor = configuracion.colores.ColorOtrasFormas;
                        btn2.FlatAppearance.MouseOverBackColor = configuracion.colores.ColorOtrasFormas;
                    }
                }
            }
        }

        private void Bn_Teclado_Click(object sender, EventArgs e)
        {
            TTecladoVirtual tc = new TTecladoVirtual(); tc.StartOSK();
            // Focus returns to the card field so on-screen keyboard input lands there.
            this.ActiveControl = txtTarjeta;
        }

        private void FrmSolicitaTarjeta_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter acts like F1; handlers are called directly with null event args.
            if (e.KeyCode == Keys.F1 || e.KeyCode == Keys.Return) Bn_Consultar_Click(Bn_Consultar, null);
            if (e.KeyCode == Keys.F2) btnActivar_Click(btnActivar, null);
            if (e.KeyCode == Keys.Escape) Bn_Salir_Click(Bn_Salir, null);
        }
    }
}
