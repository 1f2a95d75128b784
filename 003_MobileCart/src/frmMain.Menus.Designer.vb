Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnAddRows As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents tsddbView As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ListToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SmallIconToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DetailsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnChangeColor As System.Windows.Forms.Button
    Friend WithEvents cmsTagType As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EuropeanUniTagsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AmazonTagsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReadSingleTagAmazonToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrDisableReadDelay As System.Windows.Forms.Timer

End Class
