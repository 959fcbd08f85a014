Imports DLL_DataManagement

''' <summary>
''' The address screen: areas, estates and buildings.
''' </summary>
Public Class AddressTests
    ''' <summary>
    ''' Each test gets its own traditional Chinese instance, and both grids start unfiltered.
    ''' </summary>
    Private ReadOnly address As New clsDMAddress("tc", 0)
    Private ReadOnly grdEstate As DataGridView = NewGrid()
    Private ReadOnly grdBuilding As DataGridView = NewGrid()

    Public Sub New()
        Clear("address_area", "address_estate", "address_building")
        ' Area 1 holds estates 太古城 (order 0) and 康怡 (order 1), and area 2 holds 美孚. Buildings A座
        ' and B座 belong to estate 2, and C座 to estate 1.
        Exec("INSERT INTO address_area VALUES (1, '港島'), (2, '九龍');" &
             "INSERT INTO address_estate (addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content) VALUES (1, 1, 1, '康怡'), (2, 1, 0, '太古城'), (3, 2, 0, '美孚');" &
             "INSERT INTO address_building (addrBuilding_id, addrEstate_id, addrBuilding_order, addrBuilding_content) VALUES (1, 2, 0, 'A座'), (2, 2, 1, 'B座'), (3, 1, 0, 'C座')")
        address.fetchAddrEstate(grdEstate)
        address.fetchAddrBuilding(grdBuilding)
    End Sub

    Private ReadOnly Property dvEstate As DataView
        Get
            Return grdEstate.DataSource
        End Get
    End Property

    Private ReadOnly Property dvBuilding As DataView
        Get
            Return grdBuilding.DataSource
        End Get
    End Property

    <Fact>
    Public Sub FetchFilterAndReloadShowWhatTheDatabaseHolds()
        Dim english As New clsDMAddress("en", 0)
        Dim grdArea As DataGridView = NewGrid()
        english.fetchAddrArea(grdArea)
        ' A second fetch on the same grid still leaves two columns. The area names appear as
        ' stored; only the header follows the language.
        english.fetchAddrArea(grdArea)
        Assert.Equal("港島|九龍", Values(grdArea.DataSource, "addrArea_content"))
        Assert.Equal("Area", grdArea.Columns("addrArea_content").HeaderText)
        Assert.Equal(2, grdArea.ColumnCount)
        Assert.Equal("樓宇", grdBuilding.Columns("addrBuilding_content").HeaderText)

        ' The second argument names the parent level. Rows show by order, so 太古城 at 0 comes before
        ' 康怡.
        address.filterAddress("1", "addrArea", dvEstate)
        Assert.Equal("太古城|康怡", Values(dvEstate, "addrEstate_content"))
        address.filterAddress("2", "addrEstate", dvBuilding)
        Assert.Equal("A座|B座", Values(dvBuilding, "addrBuilding_content"))

        Exec("INSERT INTO address_estate (addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content) VALUES (9, 1, 2, '杏花邨')")
        address.reloadAddress()
        ' The reload keeps the area 1 filter and picks up the estate written straight to the
        ' database.
        Assert.Equal("太古城|康怡|杏花邨", Values(dvEstate, "addrEstate_content"))
    End Sub

    <Fact>
    Public Sub ModifyEstateAddsWithinItsAreaAndRefusesBlankOrDuplicateNames()
        address.filterAddress("1", "addrArea", dvEstate)
        Assert.True(address.modifyAddrEstate(-1, "1", "杏花邨", dvEstate, "ADD"))
        ' The ID is one past the highest estate ID in any area (3), while the order is one past
        ' the highest within area 1.
        Assert.Equal("杏花邨:4:2", dvEstate(2)("addrEstate_content") & ":" & dvEstate(2)("addrEstate_id") & ":" & dvEstate(2)("addrEstate_order"))
        ' Duplicates are checked within an area only, so 康怡 is accepted for area 2.
        Assert.True(address.modifyAddrEstate(-1, "2", "康怡", dvEstate, "ADD"))

        ' A name made of only a space counts as blank.
        Dim cases = {({" ", "請輸入屋苑"}), ({"康怡", "屋苑重複"})}
        For Each c In cases
            Dim bResult As Boolean = True
            Assert.Contains(c(1), Assert.Single(Dialogs(Sub() bResult = address.modifyAddrEstate(-1, "1", c(0), dvEstate, "ADD"))))
            Assert.False(bResult)
        Next

        address.EditMode = True
        ' An edit that keeps the row's own name is accepted; an edit that takes a sibling's name
        ' is not.
        Assert.True(address.modifyAddrEstate(1, "1", "康怡", dvEstate, "EDIT"))
        Assert.Contains("屋苑重複", Assert.Single(Dialogs(Sub() address.modifyAddrEstate(1, "1", "太古城", dvEstate, "EDIT"))))
        Assert.True(address.modifyAddrEstate(1, "1", "康怡花園", dvEstate, "EDIT"))
        Assert.Equal("太古城|康怡花園|杏花邨", Values(dvEstate, "addrEstate_content"))
    End Sub

    <Fact>
    Public Sub ModifyBuildingAddsWithinItsEstateAndRefusesBlankOrDuplicateNames()
        address.filterAddress("2", "addrEstate", dvBuilding)
        Assert.True(address.modifyAddrBuilding(-1, "2", "C座", dvBuilding, "ADD"))
        Assert.Equal("A座|B座|C座", Values(dvBuilding, "addrBuilding_content"))
        ' Building ID 4 follows the highest ID, 3, and order 2 follows A座 and B座.
        Assert.Equal("4:2", dvBuilding(2)("addrBuilding_id") & ":" & dvBuilding(2)("addrBuilding_order"))
        Assert.Contains("樓宇重複", Assert.Single(Dialogs(Sub() address.modifyAddrBuilding(-1, "2", "A座", dvBuilding, "ADD"))))
        Assert.Contains("請輸入樓宇", Assert.Single(Dialogs(Sub() address.modifyAddrBuilding(-1, "2", "", dvBuilding, "ADD"))))

        Assert.True(address.modifyAddrBuilding(0, "2", "A座", dvBuilding, "DEL"))
        Assert.Equal("B座|C座", Values(dvBuilding, "addrBuilding_content"))
        ' The delete renumbers the rest of the estate from 0, closing the gap that A座 left.
        Assert.Equal("0|1", Values(dvBuilding, "addrBuilding_order"))
    End Sub

    <Fact>
    Public Sub DeletingAnEstateDeletesItsBuildingsAndSaveWritesIt()
        address.filterAddress("1", "addrArea", dvEstate)
        Assert.True(address.modifyAddrEstate(0, "1", "太古城", dvEstate, "DEL"))
        ' Deleting 太古城 moves 康怡 from order 1 to 0 and takes A座 and B座 with it, leaving only C座 in
        ' the unfiltered building view.
        Assert.Equal("康怡", Values(dvEstate, "addrEstate_content"))
        Assert.Equal("0", Values(dvEstate, "addrEstate_order"))
        Assert.Equal("C座", Values(dvBuilding, "addrBuilding_content"))
        Assert.True(address.bHasChange())

        Assert.True(address.saveAddress("staff1"))
        ' Estate 2 and its buildings are gone from the database, and 康怡's new order is stored.
        Assert.Equal("1:0|3:0", Column("SELECT CONCAT(addrEstate_id, ':', addrEstate_order) FROM address_estate ORDER BY addrEstate_id"))
        Assert.Equal("3", Column("SELECT addrBuilding_id FROM address_building"))
    End Sub

    <Fact>
    Public Sub SaveMovesNewIDsPastThoseSavedElsewhere()
        address.modifyAddrEstate(-1, "2", "黃埔", dvEstate, "ADD")
        ' Estate 4 here is the one just added in memory.
        address.modifyAddrBuilding(-1, "4", "一座", dvBuilding, "ADD")
        ' Another workstation saves estates 4 and 5 and building 4 in the meantime.
        Exec("INSERT INTO address_estate (addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content) VALUES (4, 2, 1, 'x'), (5, 2, 2, 'y');" &
             "INSERT INTO address_building (addrBuilding_id, addrEstate_id, addrBuilding_order, addrBuilding_content) VALUES (4, 5, 0, 'z')")

        Assert.True(address.saveAddress("staff1"))
        Assert.Equal("6", Column("SELECT addrEstate_id FROM address_estate WHERE addrEstate_content = '黃埔'"))
        ' On save, the new estate moves past the stored 5 to 6, and the new building moves past
        ' the stored 4 to 5. The building's estate link follows from 4 to 6.
        Assert.Equal("5:6", Column("SELECT CONCAT(addrBuilding_id, ':', addrEstate_id) FROM address_building WHERE addrBuilding_content = '一座'"))
    End Sub

    <Fact>
    Public Sub SaveLeavesTheDatabaseAsItWasWhenAStatementFails()
        address.modifyAddrEstate(-1, "2", "黃埔", dvEstate, "ADD")
        ' The 101-character building name makes a statement of the save fail.
        address.modifyAddrBuilding(-1, "3", New String("樓"c, 101), dvBuilding, "ADD")

        Dim bResult As Boolean = True
        Assert.Contains("儲存失敗", Assert.Single(Dialogs(Sub() bResult = address.saveAddress("staff1"))))
        Assert.False(bResult)
        ' The new estate, saved along with the failing building, is not left behind: only the
        ' three seeded estates remain.
        Assert.Equal("1|2|3", Column("SELECT addrEstate_id FROM address_estate ORDER BY addrEstate_id"))
    End Sub
End Class
