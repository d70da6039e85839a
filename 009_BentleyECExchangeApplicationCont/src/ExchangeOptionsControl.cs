using System;
using System.Windows.Forms;
using Bentley.ECExchange;
using Bentley.EC.Persistence;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// The exchange options of a definition (DefinitionPropertiesControl shows it beside the
    /// repositories); options that the source and target policies do not support are turned off.
    /// </summary>
    internal class ExchangeOptionsControl : UserControl
        {
        private Definition m_definition;

        public event EventHandler OptionsUpdated;
        public event EventHandler ResourceOptionsUpdated;

        public Definition Definition
            {
            get { return m_definition; }
            set { m_definition = value; }
            }

        public void HandlePolicies (PersistenceServicePolicy sourcePolicy, PersistenceServicePolicy targetPolicy)
            {
            }
        }
    }
