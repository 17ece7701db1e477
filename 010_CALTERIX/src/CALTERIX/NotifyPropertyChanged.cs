/*
 * Raises PropertyChanged with the given property name when derived classes call OnPropertyChanged.
 */
using System;
using System.ComponentModel;

namespace CALTERIX {
  [Serializable]
  public class NotifyPropertyChanged: INotifyPropertyChanged {
    public event PropertyChangedEventHandler PropertyChanged;

    protected virtual void OnPropertyChanged(string property) {
      // The event is null while nothing subscribes, so raising is skipped then.
      if (PropertyChanged != null)
        PropertyChanged(this, new PropertyChangedEventArgs(property));
    }
  }
}
