/*
 * Holds a watched command's name and the local time this item was created, which is when timing of
 * that command starts.
 */
using System;
using Rhino;

namespace Commands.Commands.Alerter
{
  class AlerterItem
  {
    string m_command_name;
    DateTime m_start_time;
    public AlerterItem(string command_name)
    {
      this.m_command_name = command_name;
      this.m_start_time = DateTime.Now;
    }
    public string CommandName
    {
      get{return m_command_name;}
      set{m_command_name = value;}
    }
    public DateTime StartTime
    {
      get{return m_start_time;}
      set{m_start_time = value;}
    }
  }
}
