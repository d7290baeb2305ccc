/*
 * Plain container for license details: serial number, owner, e-mail, purchase date as text,
 * activation time and key, a validity flag and a computer identifier. Unlike the model types, it
 * calls no OnPropertyChanged.
 */
using DevExpress.Mvvm;
using System;

namespace Finanzmanager.Model
{
    public class ProgramLicense
    {
        public string SerialNumber { get; set; } = string.Empty;
        public string Owner { get; set; } = string.Empty;
        public string EMail { get; set; } = string.Empty;
        public string DateOfPurchase { get; set; } = string.Empty;
        public DateTime ActivationTime { get; set; }
        public string ActivationKey { get; set; } = string.Empty;
        public bool IsValid { get; set; }
        public string ComputerId { get; set; } = string.Empty;
    }
}
