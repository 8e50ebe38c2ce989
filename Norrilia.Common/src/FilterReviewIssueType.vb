''' <summary>
''' Lists the kinds of mismatch found when a filter setup is compared with a recommended one. Each
''' member except Undefined carries a readable description through the EnumDescription attribute.
''' </summary>
Public Enum FilterReviewIssueType
  ''' <summary>
  ''' Undefined has the value 0 and is the default for any unset field of this type. It has no
  ''' description attribute.
  ''' </summary>
  Undefined
  <Readers.EnumDescription("Filter not being used because the default configuration matches the current filter configuration.")> DefaultNotUsed
  ''' <summary>
  ''' Operation filters, data lots and time filters each have a pair of issues: one for how many are
  ''' active, and one for which one is active.
  ''' </summary>
  <Readers.EnumDescription("The number of active operation filters does not match the recommended.")> OperationFilterCount
  <Readers.EnumDescription("The active operation filter does not match the recommended.")> OperationFilterName
  <Readers.EnumDescription("The number of active datalots does not match the recommended.")> DataLotCount
  <Readers.EnumDescription("The active datalot frequency does not match the recommended.")> DataLotName
  <Readers.EnumDescription("The number of active time filters does not match the recommended.")> TimeFilterCount
  <Readers.EnumDescription("The active time filter does not match the recommended.")> TimeFilterName
  ''' <summary>
  ''' Location filters and location exclusions are judged only on how many offset groups they have.
  ''' </summary>
  <Readers.EnumDescription("The number of location filter offset groups does not match what is recommended.")> LocationFilterOffsets
  <Readers.EnumDescription("The number of location exclusion offset groups does not match what is recommended.")> LocationExclusionOffsets
  <Readers.EnumDescription("The number of data exclusion mask filters being applied does not match the default filter.")> ExclusionFilterCount
  ''' <summary>
  ''' These two members cover a software filter used in place of a data exclusion mask filter. The
  ''' members after them compare a single exclusion filter with its recommended counterpart, field
  ''' by field.
  ''' </summary>
  <Readers.EnumDescription("A software exclusion filter is being used in place of a data exclusion mask filter based on the recommended filter.")> CustomDataFilter
  <Readers.EnumDescription("A software operation filter is being used in place of a data exclusion mask filter based on the recommended filter.")> CustomOperationFilter
  <Readers.EnumDescription("An exclusion filter is using a different source parameter than the equivalent recommended filter.")> ExclusionFilterSource
  <Readers.EnumDescription("An exclusion filter is using a different alignment image file than the equivalent recommended filter.")> ExclusionFilterAlignmentFile
  <Readers.EnumDescription("An exclusion filter is using a different alignment than the equivalent recommended filter.")> ExclusionFilterAlignment
  <Readers.EnumDescription("An exclusion filter is using a different line than the equivalent recommended filter.")> ExclusionFilterLine
  <Readers.EnumDescription("An exclusion filter is using a different exclusion type than the equivalent recommended filter.")> ExclusionFilterType
  <Readers.EnumDescription("Group does not exist in the target setup file.")> GroupMissing
End Enum
