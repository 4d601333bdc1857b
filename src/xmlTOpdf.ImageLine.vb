' Renders image and filled-bar elements from XML nodes onto a PDF page through PDFLIB. Both
' routines share a layout cursor in the caller's Params dictionary, which must hold current_x,
' current_y, pagewidth and pagemargin. Each routine reads its node's attributes with numeric
' defaults, computes an x position from the align attribute, and lowers current_y past what it
' drew, since PDF y grows upward. When DRAW is false, only current_y moves and nothing is written.
' Elements taller than PDFPARAMS pageheight minus seven margins are skipped without moving the
' cursor.
Partial Public Class xmlTOpdf
	
	
	
 
    Private Sub create_image (ByRef Node as object, ByRef Params as Dictionary(Of object,object), byref DRAW as boolean )

        dim image_params as new Dictionary (Of object,object)   
                  
        
        ' A missing or non-numeric scale falls back to 1, so the image keeps its natural size.
        if not isNumeric (Node.getAttribute("scale")) then
            image_params("scale")=1
        else
            image_params("scale")=node.getAttribute("scale")
        end if
        
         if IsNull(Node.getAttribute("source")) then
            image_params("source")=""
        else
            image_params("source")=node.getAttribute("source")
        end if
        ' Width and height stay 0 until the file is opened, so the alignment, the height check and
        ' the DRAW=False branch below all see 0.
        image_params("width")=0
        image_params("height")=0
     
        
       select case UCase(Node.getAttribute("align"))
        
            case "RIGHT"               
                image_params("current_x")=Params("current_x")+Params("pagewidth")-Params("pagemargin")-image_params("width")
                
            case "CENTER"              
                image_params("current_x")=Params("current_x")+(Params("pagewidth")/2)-(image_params("width")/2)
               
            case Else              
                image_params("current_x")=Params("current_x")+Params("pagemargin")
                
        end select

        ' si height > niz quitter
        if CLng(image_params("height")) > PDFPARAMS("pageheight")-7*PDFPARAMS("pagemargin") then exit sub

         ' si draw=False on avance ptr sans ecrire
        if draw=False then
            Params("current_y")=Params("current_y")-image_params("height")
            exit sub
        end if
    
       
      
        image_params("current_y")=Params("current_y")-image_params("height")
        
        image_params("image")= PDFLIB.open_image_file ("jpeg",  image_params("source"), "", 0)
        image_params("width")=PDFLIB.get_value("imagewidth", image_params("image"))*image_params("scale")
        image_params("height")=PDFLIB.get_value("imageheight", image_params("image"))*image_params("scale")
        
        ' Completes the alignment now that the scaled width is known. Example: with pagewidth 600,
        ' margin 30, current_x 0 and a 200-wide image at scale 0.5 (width 100), RIGHT moves x from
        ' 570 to 470 and CENTER moves it from 300 to 250.
        select case UCase(Node.getAttribute("align"))
        
            case "RIGHT"
               
                image_params("current_x")=image_params("current_x")-image_params("width")
                
            case "CENTER"
               
                image_params("current_x")=image_params("current_x")-(image_params("width")/2)
                
        end select
     
        ' The lower-left corner is placed height+1 below the cursor, so the image's top sits one
        ' unit under current_y.
        PDFLIB.place_image  (image_params("image"), image_params("current_x"), image_params("current_y")-image_params("height")-1, image_params("scale"))       
        PDFLIB.close_image (image_params("image"))
   
        
         ' Leaves the cursor at the image's bottom edge for the next element, with current_x
         ' unchanged.
         params("current_y")=image_params("current_y")-image_params("height")-1
         params("current_x")=params("current_x")
     
    End sub
   
      
    ''' <summary>
    ''' Draws a filled rectangle, so height is the bar's thickness rather than a stroke width.
    ''' </summary>
    Private Sub create_line (byRef Node as object ,ByRef Params as Dictionary(Of object,object), byref DRAW as boolean)
        
        dim line_params as new Dictionary (Of object,object)       
 
        ' récup données 
           
        if not IsNumeric (Node.getAttribute("height")) then
            line_params("height")=1
        else
            line_params("height")=node.getAttribute("height")
        end if
         
        ' pwidth is a percentage of the width between the margins. Example: pagewidth 600, margin
        ' 30 and pwidth 50 give CInt(540*50/100)=270; without pwidth the bar spans all 540.
        if not IsNumeric (Node.getAttribute("pwidth")) then
            line_params("width")=Params("pagewidth")-(Params("pagemargin")*2)
        else
            line_params("width")=CInt((Params("pagewidth")-(Params("pagemargin")*2))*Node.getAttribute("pwidth")/100)
        end if
        
         ' Each colour component defaults to 0, so missing r, g and b give black; values are
         ' passed to setcolor as read.
         if not IsNumeric (Node.getAttribute("r")) then
            line_params("r")=0
        else
            line_params("r")=node.getAttribute("r")
        end if
          if not IsNumeric (Node.getAttribute("g")) then
            line_params("g")=0
        else
            line_params("g")=node.getAttribute("g")
        end if
          if not IsNumeric (Node.getAttribute("b")) then
            line_params("b")=0
        else
            line_params("b")=node.getAttribute("b")
        end if
        
        ' Width is already known here, so a single select positions the bar; RIGHT makes it end at
        ' pagewidth minus margin from current_x.
        select case UCase(Node.getAttribute("align"))
        
            case "RIGHT"
               
                line_params("current_x")=Params("current_x")+Params("pagewidth")-Params("pagemargin")-line_params("width")
                
            case "CENTER"
               
                line_params("current_x")=Params("current_x")+(Params("pagewidth")/2)-(line_params("width")/2)
                
             case Else
               
                line_params("current_x")=Params("current_x")+Params("pagemargin")
                
        end select
        ' si height > niz quitter
        if CLng(line_params("height")) > PDFPARAMS("pageheight")-7*PDFPARAMS("pagemargin") then exit sub

         ' si draw=False on avance ptr sans ecrire
        if draw=False then
            Params("current_y")=Params("current_y")-line_params("height")
            exit sub
        end if  	
        
        ' Example: with current_y 700 and height 1, the rectangle spans 699 to 700 and current_y
        ' ends at 698. This leaves one height of space below the bar, whereas the DRAW=False
        ' branch moves the cursor by height only.
        line_params("current_y")=Params("current_y")-line_params("height")
        PDFLIB.setcolor ("fill", "rgb",line_params("r"),line_params("g"),line_params("b"), 0)
        PDFLIB.rect(line_params("current_x"),line_params("current_y"),line_params("width"),line_params("height"))
        PDFLIB.fill

        params("current_y")=line_params("current_y")-line_params("height")
        params("current_x")=params("current_x")
             
    end Sub
        
End Class
