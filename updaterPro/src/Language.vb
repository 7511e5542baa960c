''' <summary>
''' Maps a language and a numeric message id to the text the updater shows. Language_t chooses a
''' branch, LanguageString_t and Id_t give names to the ids, and getLangStr joins them: it takes the
''' id as a plain Integer, finds the text in a nested Select by language and then id, and finishes
''' by turning literal backslash-n pairs into real line breaks. No state is kept between calls, so
''' the language can change from one call to the next, and each result depends only on its two
''' arguments.
''' </summary>
Module Language

    ''' <summary>
    ''' getLangStr switches on these numbers, so a language saved or passed as an Integer must keep
    ''' them, and a value outside 0 to 5 reaches no branch. DE, SP and FR have their own branches,
    ''' but after the line-break pass each of them returns exactly the EN text for every id.
    ''' </summary>
    Enum Language_t As Integer
        ''' <summary>
        ''' Zero is also the default of an unassigned Language_t variable, so a language that was
        ''' never set falls into the English branch.
        ''' </summary>
        EN = 0
        IT = 1
        DE = 2
        SP = 3
        FR = 4
        ''' <summary>
        ''' Besides IT, this is the only language with translated texts. Even so, its branch returns
        ''' the English text for WriteRom, TempFileMissing, _98PERCENTO and Reconnect.
        ''' </summary>
        JP = 5


    End Enum

    ''' <summary>
    ''' Each value is one message id and means the same message in every language. ERROR_16 to
    ''' ERROR_19 and TempFileMissing equal the error code printed in their own text (16 to 19 and
    ''' 24), so renumbering them makes the shown code disagree with the name. Ids 2, 4, 5, 9, 10 and
    ''' 13 have no member here: Id_t names all of them but 13, which only the raw Integer reaches.
    ''' </summary>
    Enum LanguageString_t As Integer
        ''' <summary>
        ''' In each branch of getLangStr, Select Case takes the first Case that matches, and the
        ''' bare numbers 2, 4, 5, 9, 10 and 13 are Cases too. Giving a member here one of those
        ''' numbers, or a number another member already has, makes its text depend on which Case
        ''' comes first in each branch.
        ''' </summary>
        WaitForDevice = 0
        DeviceNotFound = 1
        ''' <summary>
        ''' Value 3 falls between the bare Cases 2 and 4, so the named ids and the literal ones
        ''' interleave rather than forming separate ranges.
        ''' </summary>
        Aborted = 3
        PrepareDownload = 6
        StartDownload = 7
        TransferError = 8
        FwEqual = 11
        DownloadActive = 12
        Rebooting = 14
        ''' <summary>
        ''' In every branch the text is only the unit word, with no number and no surrounding
        ''' spaces.
        ''' </summary>
        Sec = 15
        ''' <summary>
        ''' Ids 16, 17 and 18 share one wording that differs only in the code at its end. Id 19 has
        ''' its own text about choosing firmware that matches the model.
        ''' </summary>
        ERROR_16 = 16
        ERROR_17 = 17
        ERROR_18 = 18
        ERROR_19 = 19
        FwOldQuestion = 20
        ''' <summary>
        ''' Declared out of numeric order, after 20 and before 21, which has no effect because every
        ''' member has an explicit value. In each branch its text is the first sentence of
        ''' FwOldQuestion without the question that follows.
        ''' </summary>
        FwOld = 23
        ''' <summary>
        ''' In JP this id returns the very same text as DownloadActive, so the two states read alike
        ''' there.
        ''' </summary>
        WriteKeys = 21
        WriteRom = 22
        TempFileMissing = 24
        ''' <summary>
        ''' Resolves to 'Firmware update check' in EN, DE, FR, SP and JP, and to an Italian text in
        ''' IT.
        ''' </summary>
        _98PERCENTO = 25
        ''' <summary>
        ''' Highest id: every branch has a Case for each id from 0 to 26 and none outside that
        ''' range. A new message therefore needs a Case in all six branches, and a negative id, or
        ''' one of 27 and above, returns the empty string.
        ''' </summary>
        Reconnect = 26

    End Enum

    ''' <summary>
    ''' The names Form1 uses for its messages, each taking the id of an existing text.
    ''' </summary>
    Enum Id_t As Integer
        ''' <summary>
        ''' Each member either aliases a LanguageString_t member, and so follows it if that member
        ''' is renumbered, or holds a bare number that must stay equal to the literal Case in
        ''' getLangStr. Ids 1, 6, 8, 17, 18, 23, 24 and 26 have no name here.
        ''' </summary>
        searchingDevice = LanguageString_t.WaitForDevice
        ''' <summary>
        ''' Resolves to the prompt asking the user to choose a firmware, EN 'Please choose a
        ''' firmware for upload...'.
        ''' </summary>
        file_notValid_pleaseSelezStartAgain = 2
        updateAborted = LanguageString_t.Aborted
        ''' <summary>
        ''' Resolves to the device-read error that asks the user to retry.
        ''' </summary>
        DFU_errorWrite_beforeAction = 4
        ''' <summary>
        ''' Resolves to the refusal text carrying error code 5, which has the same wording as
        ''' ERROR_16 to ERROR_18 apart from the code.
        ''' </summary>
        DFU_beta_version = 5
        DFU_writing = LanguageString_t.StartDownload
        ''' <summary>
        ''' Resolves to the 'Can not initialize the device!' text.
        ''' </summary>
        DFU_download_error = 9
        ''' <summary>
        ''' Resolves to a refusal to install a version older than the one on the device, unlike
        ''' FwOldQuestion, which asks whether to continue.
        ''' </summary>
        fw_versionTooOld = 10
        ''' <summary>
        ''' In EN, IT, DE, FR and SP this text holds a literal backslash-n that getLangStr turns
        ''' into a line break. The JP text is a single line.
        ''' </summary>
        fw_versionAlreadyInstalled = LanguageString_t.FwEqual
        ''' <summary>
        ''' Same id as DownloadActive, whose JP text is two lines joined by ControlChars.NewLine.
        ''' </summary>
        DFU_flashing = LanguageString_t.DownloadActive
        detachAndReattach_inProgress = LanguageString_t.Rebooting
        detachAndReattach_inProgress_Sec = LanguageString_t.Sec
        ''' <summary>
        ''' Codes 16 and 19 can be reached by name here, while 17 and 18 are reached only through
        ''' LanguageString_t or the raw Integer.
        ''' </summary>
        file_fileError_pleaseSelezStartAgain = LanguageString_t.ERROR_16
        file_btTypeError_pleaseSelezStartAgain = LanguageString_t.ERROR_19
        ''' <summary>
        ''' Resolves to a two-line text: the FwOld sentence, then a question asking whether to
        ''' continue.
        ''' </summary>
        backdoor_dfuOld_doYouWantToStart = LanguageString_t.FwOldQuestion
        ''' <summary>
        ''' Resolves to the key-update progress text.
        ''' </summary>
        bt8000_writing = LanguageString_t.WriteKeys
        ''' <summary>
        ''' The ROM text is 'Programming ROM.' in every branch except IT.
        ''' </summary>
        ROM_writing = LanguageString_t.WriteRom
        DFU_validate = LanguageString_t._98PERCENTO
    End Enum

    ''' <summary>
    ''' Returns the text for message id x in language Lang. x is Integer rather than
    ''' LanguageString_t, so Id_t values and ids without a LanguageString_t member can be passed.
    ''' An unknown language or id gives an empty string and never Nothing, so the Replace calls at
    ''' the end cannot fail on a null.
    ''' </summary>
    Function getLangStr(ByVal Lang As Language_t, ByVal x As Integer) As String
        ' Holds the chosen text. The inner Select assigns it at most once, and the two Replace
        ' calls then rewrite it.
        Dim res As String

        ' A language or id that matches no Case leaves both Select blocks without touching res, so
        ' this starting value is what comes back.
        res = ""
        ' The outer Select picks the language and the inner one picks the id. Each branch carries
        ' its own complete table with no fallback to English, so a text added to EN alone comes
        ' back empty in the other five languages.
        Select Case Lang
            Case Language_t.EN
                ' Cases mix LanguageString_t members with bare numbers, and both are compared as
                ' Integers with x, so an Id_t value passed in matches whichever Case shares its
                ' number.
                Select Case x
                    Case LanguageString_t.WaitForDevice
                        res = "Waiting for device... "
                    Case LanguageString_t.DeviceNotFound
                        res = "No device found on your system!"
                    Case 2
                        res = "Please choose a firmware for upload..."
                    Case LanguageString_t.Aborted
                        res = "Upgrade canceled."
                    Case 4
                        res = "Error, reading from device. Please retry."
                    Case 5
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 5."
                    Case LanguageString_t.PrepareDownload
                        res = "Preparing for downloading the new firmware... "
                    Case LanguageString_t.StartDownload
                        res = "Starting download process..."
                    Case LanguageString_t.TransferError
                        res = "Transfer error!"
                    Case 9
                        res = "Can not initialize the device!"
                    Case 10
                        res = "It is not possible to upload a firmware version that is older than the version already on your device"
                    Case LanguageString_t.FwEqual
                        ' In a VB string literal the backslash-n pair is two plain characters, not
                        ' an escape. The Replace at the end of the function makes it a line break.
                        res = "The Firmware is the same than that in the device!\nContinue anyway?"
                    Case LanguageString_t.DownloadActive
                        res = "Firmware upgrade in progress, do not disconnect."
                    Case 13
                        res = "Reading device information in progress, do not disconnect."
                    Case LanguageString_t.Rebooting
                        res = "Rebooting device, please wait.."
                    Case LanguageString_t.Sec
                        res = "sec"
                    Case LanguageString_t.ERROR_16
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 16."
                    Case LanguageString_t.ERROR_17
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 17."
                    Case LanguageString_t.ERROR_18
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 18."
                    Case LanguageString_t.ERROR_19
                        res = "Error during the updating process. Please make sure you choose the correct firmware corresponding to your Intercom model (Error code 19)."
                    Case LanguageString_t.FwOldQuestion
                        ' Builds the break with ControlChars.NewLine at once, while the DE, FR and
                        ' SP copies write backslash-n; both give the same text after the Replace.
                        res = "Firmware older than that in the device!" & ControlChars.NewLine & "Continue anyway?"
                    Case LanguageString_t.WriteKeys
                        res = "Update keys in progress, do not disconnect."
                    Case LanguageString_t.WriteRom
                        res = "Programming ROM."
                    Case LanguageString_t.FwOld
                        res = "Firmware older than that in the device!"
                    Case LanguageString_t.TempFileMissing
                        res = "Temp file is missing (Error code 24)."
                    Case LanguageString_t._98PERCENTO
                        res = "Firmware update check"
                    Case LanguageString_t.Reconnect
                        res = "Please disconnect and reconnect the device"
                End Select
            ' Every id here has its own Italian text, including the ids that JP leaves in English.
            Case Language_t.IT
                Select Case x
                    Case LanguageString_t.WaitForDevice
                        res = "In attesa del dispositivo... "
                    Case LanguageString_t.DeviceNotFound
                        res = "Nessun dispositivo trovato!"
                    Case 2
                        res = "Per favore scegli un firmware per il trasferimento..."
                    Case LanguageString_t.Aborted
                        res = "Upgrade annullato."
                    Case 4
                        res = "Errore durante la lettura dal dispositivo. Per favore ritentare."
                    Case 5
                        res = "Attenzione! Questo firmware non può essere trasferito sul vostro device. Per informazioni contattare l'assistenza e comunicare il codice errore 5."
                    Case LanguageString_t.PrepareDownload
                        res = "Preparativi per il trasferimento... "
                    Case LanguageString_t.StartDownload
                        res = "Avvio trasferimento..."
                    Case LanguageString_t.TransferError
                        res = "Problema durante il trasferimento!"
                    Case 9
                        res = "Non riesco a far partire il device!"
                    Case 10
                        res = "E' possibile utilizzare solo versioni di firmware uguali o sucessive a quella già installata sul tuo dispositivo"
                    Case LanguageString_t.FwEqual
                        ' As in EN, this text relies on the backslash-n replacement for its line
                        ' break.
                        res = "Il firmware selezionato è lo stesso presente nel device.\nContinuare?"
                    Case LanguageString_t.DownloadActive
                        res = "Trasferimento in corso. Non disconnettere il dispositivo."
                    Case 13
                        res = "Sto leggendo le informazioni del device. Non disconnettere il dispositivo."
                    Case LanguageString_t.Rebooting
                        res = "Riavvio del dispositivo in corso, per favore attendere.."
                    Case LanguageString_t.Sec
                        res = "sec"
                    Case LanguageString_t.ERROR_16
                        res = "Attenzione! Questo firmware non può essere trasferito sul vostro device. Per informazioni contattare l'assistenza e comunicare il codice errore 16."
                    Case LanguageString_t.ERROR_17
                        res = "Attenzione! Questo firmware non può essere trasferito sul vostro device. Per informazioni contattare l'assistenza e comunicare il codice errore 17."
                    Case LanguageString_t.ERROR_18
                        res = "Attenzione! Questo firmware non può essere trasferito sul vostro device. Per informazioni contattare l'assistenza e comunicare il codice errore 18."
                    Case LanguageString_t.ERROR_19
                        res = "Errore nella procedura di aggiornamento. Controlla di aver scelto il firmware corretto per il tuo modello di interfono (codice errore 19)."
                    Case LanguageString_t.FwOldQuestion
                        res = "Il firmware selezionato è più vecchio di quello presente nel device." & ControlChars.NewLine & "Continuare?"
                    Case LanguageString_t.WriteKeys
                        res = "Aggiornamento chiavi in corso. Non disconnettere il dispositivo."
                    Case LanguageString_t.WriteRom
                        res = "Programmazione ROM."
                    Case LanguageString_t.FwOld
                        res = "Il firmware selezionato è più vecchio di quello presente nel device."
                    Case LanguageString_t.TempFileMissing
                        res = "File temporaneo mancante (Error code 24)."
                    Case LanguageString_t._98PERCENTO
                        res = "Verifica dell'aggiornamento"
                    Case LanguageString_t.Reconnect
                        res = "Scollegare e ricollegare il dispositivo"
                End Select
            ' Word for word the EN texts. The one literal difference, the line break in
            ' FwOldQuestion, disappears after the Replace.
            Case Language_t.DE
                Select Case x
                    Case LanguageString_t.WaitForDevice
                        res = "Waiting for device... "
                    Case LanguageString_t.DeviceNotFound
                        res = "No device found on your system!"
                    Case 2
                        res = "Please choose a firmware for upload..."
                    Case LanguageString_t.Aborted
                        res = "Upgrade canceled."
                    Case 4
                        res = "Error, reading from device. Please retry."
                    Case 5
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 5."
                    Case LanguageString_t.PrepareDownload
                        res = "Preparing for downloading the new firmware... "
                    Case LanguageString_t.StartDownload
                        res = "Starting download process..."
                    Case LanguageString_t.TransferError
                        res = "Transfer error!"
                    Case 9
                        res = "Can not initialize the device!"
                    Case 10
                        res = "It is not possible to upload a firmware version that is older than the version already on your device"
                    Case LanguageString_t.FwEqual
                        res = "The Firmware is the same than that in the device!\nContinue anyway?"
                    Case LanguageString_t.DownloadActive
                        res = "Firmware upgrade in progress, do not disconnect."
                    Case 13
                        res = "Reading device information in progress, do not disconnect."
                    Case LanguageString_t.Rebooting
                        res = "Rebooting device, please wait.."
                    Case LanguageString_t.Sec
                        res = "sec"
                    Case LanguageString_t.ERROR_16
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 16."
                    Case LanguageString_t.ERROR_17
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 17."
                    Case LanguageString_t.ERROR_18
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 18."
                    Case LanguageString_t.ERROR_19
                        res = "Error during the updating process. Please make sure you choose the correct firmware corresponding to your Intercom model (Error code 19)."
                    Case LanguageString_t.FwOldQuestion
                        res = "Firmware older than that in the device!\nContinue anyway?"
                    Case LanguageString_t.WriteKeys
                        res = "Update keys in progress, do not disconnect."
                    Case LanguageString_t.WriteRom
                        res = "Programming ROM."
                    Case LanguageString_t.FwOld
                        res = "Firmware older than that in the device!"
                    Case LanguageString_t.TempFileMissing
                        res = "Temp file is missing (Error code 24)."
                    Case LanguageString_t._98PERCENTO
                        res = "Firmware update check"
                    Case LanguageString_t.Reconnect
                        res = "Please disconnect and reconnect the device"
                End Select
            ' Same English texts as the DE branch, including the backslash-n in FwOldQuestion.
            Case Language_t.FR
                Select Case x
                    Case LanguageString_t.WaitForDevice
                        res = "Waiting for device... "
                    Case LanguageString_t.DeviceNotFound
                        res = "No device found on your system!"
                    Case 2
                        res = "Please choose a firmware for upload..."
                    Case LanguageString_t.Aborted
                        res = "Upgrade canceled."
                    Case 4
                        res = "Error, reading from device. Please retry."
                    Case 5
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 5."
                    Case LanguageString_t.PrepareDownload
                        res = "Preparing for downloading the new firmware... "
                    Case LanguageString_t.StartDownload
                        res = "Starting download process..."
                    Case LanguageString_t.TransferError
                        res = "Transfer error!"
                    Case 9
                        res = "Can not initialize the device!"
                    Case 10
                        res = "It is not possible to upload a firmware version that is older than the version already on your device"
                    Case LanguageString_t.FwEqual
                        res = "The Firmware is the same than that in the device!\nContinue anyway?"
                    Case LanguageString_t.DownloadActive
                        res = "Firmware upgrade in progress, do not disconnect."
                    Case 13
                        res = "Reading device information in progress, do not disconnect."
                    Case LanguageString_t.Rebooting
                        res = "Rebooting device, please wait.."
                    Case LanguageString_t.Sec
                        res = "sec"
                    Case LanguageString_t.ERROR_16
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 16."
                    Case LanguageString_t.ERROR_17
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 17."
                    Case LanguageString_t.ERROR_18
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 18."
                    Case LanguageString_t.ERROR_19
                        res = "Error during the updating process. Please make sure you choose the correct firmware corresponding to your Intercom model (Error code 19)."
                    Case LanguageString_t.FwOldQuestion
                        res = "Firmware older than that in the device!\nContinue anyway?"
                    Case LanguageString_t.WriteKeys
                        res = "Update keys in progress, do not disconnect."
                    Case LanguageString_t.WriteRom
                        res = "Programming ROM."
                    Case LanguageString_t.FwOld
                        res = "Firmware older than that in the device!"
                    Case LanguageString_t.TempFileMissing
                        res = "Temp file is missing (Error code 24)."
                    Case LanguageString_t._98PERCENTO
                        res = "Firmware update check"
                    Case LanguageString_t.Reconnect
                        res = "Please disconnect and reconnect the device"
                End Select
            ' Same English texts as the DE and FR branches. It is reached by value 3, which comes
            ' before FR's 4 in Language_t even though this branch follows FR's, and branch order
            ' has no effect.
            Case Language_t.SP
                Select Case x
                    Case LanguageString_t.WaitForDevice
                        res = "Waiting for device... "
                    Case LanguageString_t.DeviceNotFound
                        res = "No device found on your system!"
                    Case 2
                        res = "Please choose a firmware for upload..."
                    Case LanguageString_t.Aborted
                        res = "Upgrade canceled."
                    Case 4
                        res = "Error, reading from device. Please retry."
                    Case 5
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 5."
                    Case LanguageString_t.PrepareDownload
                        res = "Preparing for downloading the new firmware... "
                    Case LanguageString_t.StartDownload
                        res = "Starting download process..."
                    Case LanguageString_t.TransferError
                        res = "Transfer error!"
                    Case 9
                        res = "Can not initialize the device!"
                    Case 10
                        res = "It is not possible to upload a firmware version that is older than the version already on your device"
                    Case LanguageString_t.FwEqual
                        res = "The Firmware is the same than that in the device!\nContinue anyway?"
                    Case LanguageString_t.DownloadActive
                        res = "Firmware upgrade in progress, do not disconnect."
                    Case 13
                        res = "Reading device information in progress, do not disconnect."
                    Case LanguageString_t.Rebooting
                        res = "Rebooting device, please wait.."
                    Case LanguageString_t.Sec
                        res = "sec"
                    Case LanguageString_t.ERROR_16
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 16."
                    Case LanguageString_t.ERROR_17
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 17."
                    Case LanguageString_t.ERROR_18
                        res = "Attention: The current firmware version can not be uploaded on your unit. Please ask the customer support about error code number 18."
                    Case LanguageString_t.ERROR_19
                        res = "Error during the updating process. Please make sure you choose the correct firmware corresponding to your Intercom model (Error code 19)."
                    Case LanguageString_t.FwOldQuestion
                        res = "Firmware older than that in the device!\nContinue anyway?"
                    Case LanguageString_t.WriteKeys
                        res = "Update keys in progress, do not disconnect."
                    Case LanguageString_t.WriteRom
                        res = "Programming ROM."
                    Case LanguageString_t.FwOld
                        res = "Firmware older than that in the device!"
                    Case LanguageString_t.TempFileMissing
                        res = "Temp file is missing (Error code 24)."
                    Case LanguageString_t._98PERCENTO
                        res = "Firmware update check"
                    Case LanguageString_t.Reconnect
                        res = "Please disconnect and reconnect the device"
                End Select
            ' Ids 5, 12, 16 to 18 and WriteKeys break their text with ControlChars.NewLine.
            ' FwEqual and FwOldQuestion stay on one line, since no backslash-n is used in this
            ' branch.
            Case Language_t.JP
                Select Case x
                    Case LanguageString_t.WaitForDevice
                        res = "インカムの応答待ち... "
                    Case LanguageString_t.DeviceNotFound
                        res = "インカムが発見できませんでした！"
                    Case 2
                        res = "更新するファームウェアを選択して下さい。"
                    Case LanguageString_t.Aborted
                        res = "更新処理がキャンセルされました。"
                    Case 4
                        res = "エラーが発生しました。もう一度試して下さい。"
                    Case 5
                        ' Here the code appears in parentheses after a line break, not inside a
                        ' sentence as in the other branches.
                        res = "注意：お使いのファームウェアのバージョンは、ファームウェアを更新することが出来ません。" & ControlChars.NewLine & "カスタマーサポートに相談して下さい。(5)"
                    Case LanguageString_t.PrepareDownload
                        res = "ファームウェア更新の準備をしています。"
                    Case LanguageString_t.StartDownload
                        res = "ファームウェアの更新処理を開始します。"
                    Case LanguageString_t.TransferError
                        res = "転送エラー！"
                    Case 9
                        res = "インカムを初期化出来ませんでした！"
                    Case 10
                        res = "お使いのファームウェアのバージョンより、古いバージョンが選択された為、ファームウェアを更新することができません。"
                    Case LanguageString_t.FwEqual
                        res = "お使いのバージョンと同じファームウェアが選択されました。更新処理を続けますか？"
                    Case LanguageString_t.DownloadActive
                        res = "ファームウェアを更新中です。" & ControlChars.NewLine & "インカムをはずさないで下さい。"
                    Case 13
                        res = "インカムからデータを読み込み中です。インカムをはずさないで下さい。"
                    Case LanguageString_t.Rebooting
                        res = "インカムを再起動しています。お待ち下さい。"
                    Case LanguageString_t.Sec
                        res = "秒"
                    Case LanguageString_t.ERROR_16
                        res = "注意：お使いのファームウェアのバージョンは、ファームウェアを更新することが出来ません。" & ControlChars.NewLine & "カスタマーサポートに相談して下さい。(16)"
                    Case LanguageString_t.ERROR_17
                        res = "注意：お使いのファームウェアのバージョンは、ファームウェアを更新することが出来ません。" & ControlChars.NewLine & "カスタマーサポートに相談して下さい。(17)"
                    Case LanguageString_t.ERROR_18
                        res = "注意：お使いのファームウェアのバージョンは、ファームウェアを更新することが出来ません。" & ControlChars.NewLine & "カスタマーサポートに相談して下さい。(18)"
                    Case LanguageString_t.ERROR_19
                        res = "ファームウェア更新処理でエラーが発生しました。お持ちの製品のモデル名と一致するファームウェアを選択してください。（19)"
                    Case LanguageString_t.FwOldQuestion
                        res = "お使いのバージョンより古いファームウェアが選択されました。更新処理を続けますか？"
                    Case LanguageString_t.WriteKeys
                        ' Same text as DownloadActive, built the same way with
                        ' ControlChars.NewLine.
                        res = "ファームウェアを更新中です。" & ControlChars.NewLine & "インカムをはずさないで下さい。"
                    Case LanguageString_t.WriteRom
                        res = "Programming ROM."
                    Case LanguageString_t.FwOld
                        res = "お使いのバージョンより古いファームウェアが選択されました。"
                    Case LanguageString_t.TempFileMissing
                        res = "Temp file is missing (Error code 24)."
                    Case LanguageString_t._98PERCENTO
                        res = "Firmware update check"
                    Case LanguageString_t.Reconnect
                        res = "Please disconnect and reconnect the device"
                End Select
        End Select

        ' Runs before the plain backslash-n pass and also removes the space in front of the
        ' backslash. The two patterns cannot overlap, because this one has a space between the
        ' backslash and the n.
        res = res.Replace(" \ n", ControlChars.NewLine)
        ' Worked example: EN FwEqual becomes 'The Firmware is the same than that in the device!'
        ' and 'Continue anyway?' on two lines. ControlChars.NewLine is a carriage return plus a
        ' line feed, so each two-character pair becomes two characters and the length is
        ' unchanged.
        res = res.Replace("\n", ControlChars.NewLine)

        Return res
    End Function

End Module
