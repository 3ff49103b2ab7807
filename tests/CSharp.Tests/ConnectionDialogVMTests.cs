/*
 * Checks that the connection dialog's view model in the KConfig3 assembly raises PropertyChanged
 * with the property's name on every set; the type is reached by reflection through its
 * assembly-qualified name, and CreateInstance with true allows a non-public constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Xunit;

namespace CSharp.Tests
{
    public class ConnectionDialogVMTests
    {
        [Fact]
        public void SettingPropertiesNotifiesBindings()
        {
            var type = Type.GetType("KConfig3.VM.VmComponents.ConnectionDialogVM, KConfig3");
            var vm = Activator.CreateInstance(type, true);
            var names = new List<string>();
            ((INotifyPropertyChanged)vm).PropertyChanged += (s, e) => names.Add(e.PropertyName);
            type.GetProperty("IsVisible").SetValue(vm, true);
            // Setting the same value again is still expected to notify, so the list holds
            // IsVisible twice.
            type.GetProperty("IsVisible").SetValue(vm, true);
            type.GetProperty("Connection").SetValue(vm, null);
            Assert.Equal(new[] { "IsVisible", "IsVisible", "Connection" }, names);
        }
    }
}
