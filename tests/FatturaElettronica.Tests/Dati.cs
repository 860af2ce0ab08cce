/*
 * Each call copies one sample file from the Data folder next to the test binaries into a new,
 * uniquely named temporary folder and returns the copy's path, so tests can rewrite or sign files
 * without touching the originals or each other.
 */
using System;
using System.IO;

namespace FatturaElettronica.Tests
{
    /// <summary>Copies a sample invoice of Data/ into a fresh temporary folder.</summary>
    static class Dati
    {
        public static string Copia(string nome)
        {
            var cartella = Path.Combine(Path.GetTempPath(), "fe_test_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(cartella);
            var path = Path.Combine(cartella, nome);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", nome), path);
            return path;
        }

        public const string Fpr = "IT01234567890_FPR01.xml";
        public const string Fpa = "IT01234567890_FPA01.xml";
        public const string Fsm = "IT01234567890_FSM01.xml";
    }
}
