Imports System.Windows.Forms
